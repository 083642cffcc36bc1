Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the product link screen: the GL heads of a product (SAM_tPrdGlLnk, one row a
    ''' head, keyed by PrdId; its history SAM_tPrdGlLnk_H, one version a HistPKID), the heads being
    ''' those of SAM_tGLHeadMst. The screen sends the heads as the grid XML in
    ''' TBLCONTROL.DataGrid_GrdXml and gets them back there, one attribute-form row a head.
    ''' </summary>
    Public Class ClsDAL_ProductLink
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrTbl As String = "SAM_tPrdGlLnk"
        Private Const StrGridCols As String = """PrdId"", ""GLHeadId"", ""HeadName"", ""CyId"""
        Private Const StrStatCols As String = """Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the grid's heads of the product of row 0 of SAM_tPrdGlLnk as a new record
        ''' awaiting approval: "-1", or "0" when the product already has links.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrPrdId As String = ds.Tables(StrTbl).Rows(0)("PrdId")
            If FnSelectRows(StrUnqId, StrPrdId, "").Rows.Count > 0 Then Return {"0", ""}
            FnInsRows(StrUnqId, ds, StrPrdId, "N", StrUsrId, StrDt, StrUsrId, StrDt)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored record's side of a save. With StrPending "Y" the record is only marked as
        ''' changed and awaiting approval; "R" drops the pending change (a record never approved
        ''' becomes rejected); otherwise ("A", or "MC" on a menu without approval) the heads of
        ''' the XML replace the stored ones as approved, the old ones going to the history first
        ''' when StrIsHistory is "Y". "-1" when the record was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrPrdId As String = ds.Tables(StrTbl).Rows(0)("PrdId")
            Dim dtOld As DataTable = FnSelectRows(StrUnqId, StrPrdId, "")
            If dtOld.Rows.Count = 0 Then Return {"0", ""}
            If StrPending = "Y" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""PrdId"" = $1", StrPrdId, StrUsrId, StrDt)
            ElseIf StrMode = "R" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""PrdId"" = $1", StrPrdId, StrUsrId, StrDt)
            Else
                If StrIsHistory = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT (SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrTbl & "_H""), * FROM """ & StrTbl & """ WHERE ""PrdId"" = $1", StrPrdId)
                End If
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""PrdId"" = $1", StrPrdId)
                FnInsRows(StrUnqId, ds, StrPrdId, "Y", dtOld.Rows(0)("CrtdBy") & "", dtOld.Rows(0)("CrtdDt") & "", StrUsrId, StrDt)
            End If
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the product's heads as grid XML (none: an empty grid).</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrPrdId As String) As String()
            Return {"-1", FnGridXml(FnSelectRows(StrUnqId, StrPrdId, ""))}
        End Function

        ''' <summary>As FnSelect for an approved record; else "0" and the message block with P019.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrPrdId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim dt As DataTable = FnSelectRows(StrUnqId, StrPrdId, " AND ""Approve"" = 'Y'")
            If dt.Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Validation", objTDll.FNReadResource("P019", StrLang, "MSG"), "")}
            Return {"-1", FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and the heads of the history version StrHistPKID as grid XML, "0" when there is none.</summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As String()
            Dim dt As DataTable = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrGridCols & ", " & StrStatCols & " FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1 ORDER BY ""GLHeadId""", StrHistPKID).Tables(0)
            Return {If(dt.Rows.Count > 0, "-1", "0"), FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrPrdId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """ WHERE ""PrdId"" = $1 LIMIT 1", StrPrdId)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" and the GL head's HeadName and CyId; "0" and the message block with V002 when it is unknown.</summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrGLHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HeadName"", ""CyId"" FROM ""SAM_tGLHeadMst"" WHERE ""GLHeadId"" = $1", StrGLHeadId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "GL head " & StrGLHeadId, "", ""), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrPrdId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""PrdId"" = $1", StrPrdId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The rows of the grid XML that the screen's TBLCONTROL.DataGrid_GrdXml holds (none: an empty table).</summary>
        Friend Function FnGridRows(ByVal ds As DataSet) As DataTable
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("DataGrid_GrdXml") & "")
            Return If(dsGrid.Tables.Count > 0, dsGrid.Tables(0), New DataTable)
        End Function

        Private Function FnSelectRows(ByVal StrUnqId As String, ByVal StrPrdId As String, ByVal StrWhere As String) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrGridCols & ", " & StrStatCols & " FROM """ & StrTbl & """ WHERE ""PrdId"" = $1" & StrWhere & " ORDER BY ""GLHeadId""", StrPrdId).Tables(0)
        End Function

        ''' <summary>One row a grid head, all with the status given; SendtoEdit is "Y" while not approved.</summary>
        Private Sub FnInsRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal StrPrdId As String, ByVal StrApprove As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrUsrId As String, ByVal StrDt As String)
            For Each dr As DataRow In FnGridRows(ds).Rows
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (" & StrGridCols & ", " & StrStatCols & ") VALUES ($1, $2, $3, $4, $5, 'N', CASE WHEN $5 = 'Y' THEN 'N' ELSE 'Y' END, $6, $7, $8, $9, CASE WHEN $5 = 'Y' THEN $8 END, CASE WHEN $5 = 'Y' THEN $9 END)",
                                           StrPrdId, dr("GLHeadId"), FnCell(dr, "HeadName"), FnCell(dr, "CyId"), StrApprove, StrCrtdBy, StrCrtdDt, StrUsrId, StrDt)
            Next
        End Sub

        Private Function FnCell(ByVal dr As DataRow, ByVal StrCol As String) As Object
            Return If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)
        End Function

        Private Function FnGridXml(ByVal dt As DataTable) As String
            Dim ds As New DataSet("GRID")
            Dim dtGrid As DataTable = dt.Copy
            dtGrid.TableName = StrTbl
            ds.Tables.Add(dtGrid)
            Return objTDll.FnXMLInAttrFrmt(ds)
        End Function
    End Class
End Namespace
