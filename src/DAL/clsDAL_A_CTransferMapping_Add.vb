Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the account-transfer mapping screen: the transfers of a business operation
    ''' (SAM_tBusnsAcctTrfmapng, one row a transfer from a debit to a credit GL head, keyed by
    ''' OprtnID; its history SAM_tBusnsAcctTrfmapng_H, one version a HistPKID). The screen sends
    ''' the transfers as the grid XML in TBLCONTROL.OPGRD_GrdXml and gets them back there.
    ''' </summary>
    Public Class clsDAL_A_CTransferMapping_Add
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrTbl As String = "SAM_tBusnsAcctTrfmapng"
        Private Const StrGridCols As String = """OprtnID"", ""SrlNo"", ""DrGLHeadId"", ""CrGLHeadId"", ""Narration"""
        Private Const StrStatCols As String = """Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the grid's transfers of the operation of row 0 of the first table as a new record
        ''' awaiting approval: "-1", or "0" when the operation already has a mapping.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrOprtnId As String = ds.Tables(0).Rows(0)("OprtnID")
            If FnSelectRows(StrUnqId, StrOprtnId, "").Rows.Count > 0 Then Return {"0", ""}
            FnInsRows(StrUnqId, ds, StrOprtnId, "N", StrUsrId, StrDt, StrUsrId, StrDt)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored record's side of a save. With StrPending "Y" the record is only marked as
        ''' changed and awaiting approval; "R" drops the pending change (a record never approved
        ''' becomes rejected); otherwise ("A", or "MC" on a menu without approval) the transfers of
        ''' the XML replace the stored ones as approved, the old ones going to the history first
        ''' when StrIsHistory is "Y". "-1" when the record was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrOprtnId As String = ds.Tables(0).Rows(0)("OprtnID")
            Dim dtOld As DataTable = FnSelectRows(StrUnqId, StrOprtnId, "")
            If dtOld.Rows.Count = 0 Then Return {"0", ""}
            If StrPending = "Y" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""OprtnID"" = $1", StrOprtnId, StrUsrId, StrDt)
            ElseIf StrMode = "R" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""OprtnID"" = $1", StrOprtnId, StrUsrId, StrDt)
            Else
                If StrIsHistory = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT (SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrTbl & "_H""), * FROM """ & StrTbl & """ WHERE ""OprtnID"" = $1", StrOprtnId)
                End If
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""OprtnID"" = $1", StrOprtnId)
                FnInsRows(StrUnqId, ds, StrOprtnId, "Y", dtOld.Rows(0)("CrtdBy") & "", dtOld.Rows(0)("CrtdDt") & "", StrUsrId, StrDt)
            End If
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the operation's transfers as grid XML (none: an empty grid).</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Return {"-1", FnGridXml(FnSelectRows(StrUnqId, StrOprtnId, ""))}
        End Function

        ''' <summary>As FnSelect for an approved record; else "0" and the message block with P019.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim dt As DataTable = FnSelectRows(StrUnqId, StrOprtnId, " AND ""Approve"" = 'Y'")
            If dt.Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Validation", objTDll.FNReadResource("P019", StrLang, "MSG"), "")}
            Return {"-1", FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and the transfers of the history version StrHistPKID as grid XML, "0" when there is none.</summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As String()
            Dim dt As DataTable = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrGridCols & ", " & StrStatCols & " FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1 ORDER BY ""SrlNo""", StrHistPKID).Tables(0)
            Return {If(dt.Rows.Count > 0, "-1", "0"), FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """ WHERE ""OprtnID"" = $1 LIMIT 1", StrOprtnId)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""OprtnID"" = $1", StrOprtnId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The rows of the grid XML that the screen's TBLCONTROL.OPGRD_GrdXml holds (none: an empty table).</summary>
        Friend Function FnGridRows(ByVal ds As DataSet) As DataTable
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("OPGRD_GrdXml") & "")
            Return If(dsGrid.Tables.Count > 0, dsGrid.Tables(0), New DataTable)
        End Function

        Private Function FnSelectRows(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrWhere As String) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrGridCols & ", " & StrStatCols & " FROM """ & StrTbl & """ WHERE ""OprtnID"" = $1" & StrWhere & " ORDER BY ""SrlNo""", StrOprtnId).Tables(0)
        End Function

        ''' <summary>One row a grid transfer, numbered in the grid's order, all with the status given; SendtoEdit is "Y" while not approved.</summary>
        Private Sub FnInsRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal StrOprtnId As String, ByVal StrApprove As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim IntSrlNo As Integer = 0
            For Each dr As DataRow In FnGridRows(ds).Rows
                IntSrlNo += 1
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (" & StrGridCols & ", " & StrStatCols & ") VALUES ($1, $2, $3, $4, $5, $6, 'N', CASE WHEN $6 = 'Y' THEN 'N' ELSE 'Y' END, $7, $8, $9, $10, CASE WHEN $6 = 'Y' THEN $9 END, CASE WHEN $6 = 'Y' THEN $10 END)",
                                           StrOprtnId, IntSrlNo, FnCell(dr, "DrGLHeadId"), FnCell(dr, "CrGLHeadId"), FnCell(dr, "Narration"), StrApprove, StrCrtdBy, StrCrtdDt, StrUsrId, StrDt)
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
