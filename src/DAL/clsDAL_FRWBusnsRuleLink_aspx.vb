Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business rule link screen: the business rules (FRW_tBusnsRulesEnt)
    ''' linked to a caller (FRW_tBRuleLnk, keyed by CallerType and CallerTypeId, one row a rule with
    ''' its success and failure actions; history FRW_tBRuleLnk_H, one version a HistPKID). The
    ''' screen sends the links as the grid XML in TBLCONTROL.GRDBRDetails_GrdXml and gets them back there.
    ''' </summary>
    Public Class clsDAL_FRWBusnsRuleLink_aspx
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrTbl As String = "FRW_tBRuleLnk"
        Private Const StrGrid As String = "GRDBRDetails_GrdXml"
        Private Const StrKey As String = " WHERE ""CallerType"" = $1 AND ""CallerTypeId"" = $2"
        Private Const StrCols As String = """CallerType"", ""CallerTypeId"", ""SrlNo"", ""BruleId"", ""SuccessAction"", ""FailureAction"", ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the grid's rules of the caller of row 0 of the first table as a new record
        ''' awaiting approval: "-1", or "0" when the caller already has links.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            If FnSelectRows(StrUnqId, dr("CallerType"), dr("CallerTypeId"), "").Rows.Count > 0 Then Return {"0", ""}
            FnInsRows(StrUnqId, ds, "N", StrUsrId, StrDt, StrUsrId, StrDt)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored record's side of a save. With StrPending "Y" the record is only marked as
        ''' changed and awaiting approval; "R" drops the pending change (a record never approved
        ''' becomes rejected); otherwise ("A", or "MC" on a menu without approval) the rules of the
        ''' XML replace the stored ones as approved, the old ones going to the history first when
        ''' StrIsHistory is "Y". "-1" when the record was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrType As String = ds.Tables(0).Rows(0)("CallerType")
            Dim StrTypeId As String = ds.Tables(0).Rows(0)("CallerTypeId")
            Dim dtOld As DataTable = FnSelectRows(StrUnqId, StrType, StrTypeId, "")
            If dtOld.Rows.Count = 0 Then Return {"0", ""}
            If StrPending = "Y" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $3, ""LstModDt"" = $4" & StrKey, StrType, StrTypeId, StrUsrId, StrDt)
            ElseIf StrMode = "R" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $3, ""LstModDt"" = $4" & StrKey, StrType, StrTypeId, StrUsrId, StrDt)
            Else
                If StrIsHistory = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT (SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrTbl & "_H""), * FROM """ & StrTbl & """" & StrKey, StrType, StrTypeId)
                End If
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrType, StrTypeId)
                FnInsRows(StrUnqId, ds, "Y", dtOld.Rows(0)("CrtdBy") & "", dtOld.Rows(0)("CrtdDt") & "", StrUsrId, StrDt)
            End If
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the caller's rules as grid XML (none: an empty grid).</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String) As String()
            Return {"-1", FnGridXml(FnSelectRows(StrUnqId, StrCallerType, StrCallerTypeId, ""))}
        End Function

        ''' <summary>As FnSelect for an approved record; else "0" and the message block with P019.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim dt As DataTable = FnSelectRows(StrUnqId, StrCallerType, StrCallerTypeId, " AND ""Approve"" = 'Y'")
            If dt.Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Validation", objTDll.FNReadResource("P019", StrLang, "MSG"), "")}
            Return {"-1", FnGridXml(dt)}
        End Function

        ''' <summary>
        ''' Puts the rules of the history version StrHistPKID as grid XML into the screen's
        ''' TBLCONTROL.GRDBRDetails_GrdXml: "-1", or "0" and the DataSet unchanged when there is none.
        ''' </summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrHistPKID As String, ByVal ds As DataSet) As String()
            Dim dt As DataTable = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & " FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1 ORDER BY ""SrlNo""", StrHistPKID).Tables(0)
            If dt.Rows.Count = 0 Then Return {"0", ""}
            ds.Tables("TBLCONTROL").Rows(0)(StrGrid) = FnGridXml(dt)
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """" & StrKey & " LIMIT 1", StrCallerType, StrCallerTypeId)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "-1" and BruleId, SuccessAction and FailureAction of the caller's link to the rule given
        ''' (no rule given: its first link); "0" and the message block with V017 when there is none.
        ''' </summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrBruleId As String, ByVal StrSuccessAction As String, ByVal StrFailAction As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BruleId"", ""SuccessAction"", ""FailureAction"" FROM """ & StrTbl & """" & StrKey & " AND ($3 = '' OR ""BruleId"" = $3) ORDER BY ""SrlNo"" LIMIT 1", StrCallerType, StrCallerTypeId, StrBruleId & "")
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", StrLang, "MSG"), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrCallerType, StrCallerTypeId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The rows of the grid XML that the screen's TBLCONTROL.GRDBRDetails_GrdXml holds (none: an empty table).</summary>
        Friend Function FnGridRows(ByVal ds As DataSet) As DataTable
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)(StrGrid) & "")
            Return If(dsGrid.Tables.Count > 0, dsGrid.Tables(0), New DataTable)
        End Function

        Private Function FnSelectRows(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrWhere As String) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & " FROM """ & StrTbl & """" & StrKey & StrWhere & " ORDER BY ""SrlNo""", StrCallerType, StrCallerTypeId).Tables(0)
        End Function

        ''' <summary>One row a grid rule, numbered in the grid's order, all with the status given; SendtoEdit is "Y" while not approved.</summary>
        Private Sub FnInsRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal StrApprove As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim IntSrlNo As Integer = 0
            For Each dr As DataRow In FnGridRows(ds).Rows
                IntSrlNo += 1
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (" & StrCols & ") VALUES ($1, $2, $3, $4, $5, $6, $7, 'N', CASE WHEN $7 = 'Y' THEN 'N' ELSE 'Y' END, $8, $9, $10, $11, CASE WHEN $7 = 'Y' THEN $10 END, CASE WHEN $7 = 'Y' THEN $11 END)",
                                           ds.Tables(0).Rows(0)("CallerType"), ds.Tables(0).Rows(0)("CallerTypeId"), IntSrlNo, dr("BruleId"), FnCell(dr, "SuccessAction"), FnCell(dr, "FailureAction"), StrApprove, StrCrtdBy, StrCrtdDt, StrUsrId, StrDt)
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
