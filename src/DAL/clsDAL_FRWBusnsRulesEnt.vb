Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business rule screen: a rule (FRW_tBusnsRulesEnt, keyed by BRuleId, with
    ''' the record status) and its sub-rules (FRW_tBusnssubRules, one row a sub-rule); their history
    ''' in FRW_tBusnsRulesEnt_H and FRW_tBusnssubRules_H, one version a HistPKID. The screen sends
    ''' the sub-rules as the grid XML in TBLCONTROL.GRDSubRules_GrdXml and gets the stored rule back
    ''' as a DataSet of the two tables.
    ''' </summary>
    Public Class clsDAL_FRWBusnsRulesEnt
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrHdr As String = "FRW_tBusnsRulesEnt"
        Private Const StrSub As String = "FRW_tBusnssubRules"
        Private Const StrHdrCols As String = """BRuleId"", ""BRuleDesc"", ""PrdId"", ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""
        Private Const StrSubCols As String = """BRuleId"", ""SubRuleID"", ""SubRuleDesc"", ""FldName"", ""Oprtr"", ""FldVal"""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the rule of row 0 of FRW_tBusnsRulesEnt with the grid's sub-rules, awaiting
        ''' approval: "-1", or "0" when the rule exists.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(StrHdr).Rows(0)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrHdr & """ (""BRuleId"", ""BRuleDesc"", ""PrdId"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"") VALUES ($1, $2, $3, $4, $5, $4, $5) ON CONFLICT DO NOTHING",
                                                            dr("BRuleId"), FnCell(dr, "BRuleDesc"), FnCell(dr, "PrdId"), StrUsrId, StrDt)
            If IntRows = 0 Then Return {"0", ""}
            Return FnInsSubrule(StrUnqId, StrXml, dr("BRuleId"), StrUsrId, StrDt)
        End Function

        ''' <summary>
        ''' Inserts the sub-rules of the grid XML (TBLCONTROL.GRDSubRules_GrdXml) for the rule given;
        ''' a row without a SubRuleID takes its place in the grid. "-1", or "0" when one already exists.
        ''' </summary>
        Public Function FnInsSubrule(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrBRuleId As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(objTDll.FnXMLToDS(StrXml).Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") & "")
            If dsGrid.Tables.Count = 0 Then Return {"-1", ""}
            For IntI As Integer = 0 To dsGrid.Tables(0).Rows.Count - 1
                Dim dr As DataRow = dsGrid.Tables(0).Rows(IntI)
                Dim StrSubId As String = FnCell(dr, "SubRuleID") & ""
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrSub & """ (" & StrSubCols & ") VALUES ($1, $2, $3, $4, $5, $6) ON CONFLICT DO NOTHING",
                                                                StrBRuleId, If(StrSubId = "", CStr(IntI + 1), StrSubId), FnCell(dr, "SubRuleDesc"), FnCell(dr, "FldName"), FnCell(dr, "Oprtr"), FnCell(dr, "FldVal"))
                If IntRows = 0 Then Return {"0", ""}
            Next
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored rule's side of a save. With StrPending "Y" it is only marked as changed and
        ''' awaiting approval; "R" drops the pending change (a rule never approved becomes
        ''' rejected); otherwise ("A", or "MC" on a menu without approval) the XML's rule and
        ''' sub-rules replace the stored ones as approved, the old ones going to the history first
        ''' when StrIsHistory is "Y". "-1" when the rule was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(StrHdr).Rows(0)
            Dim StrKey As String = " WHERE ""BRuleId"" = $1"
            Dim IntRows As Integer
            If StrPending = "Y" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, dr("BRuleId"), StrUsrId, StrDt)
            ElseIf StrMode = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, dr("BRuleId"), StrUsrId, StrDt)
            Else
                If StrIsHistory = "Y" Then
                    Dim ObjHist As Object = objtxn.FuncExecuteDS(StrUnqId, "SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrHdr & "_H""").Tables(0).Rows(0)(0)
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrHdr & "_H"" SELECT $2, * FROM """ & StrHdr & """" & StrKey, dr("BRuleId"), ObjHist)
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrSub & "_H"" SELECT $2, * FROM """ & StrSub & """" & StrKey, dr("BRuleId"), ObjHist)
                End If
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET ""BRuleDesc"" = $2, ""PrdId"" = $3, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $4, ""LstApprvdDt"" = $5" & StrKey,
                                                     dr("BRuleId"), FnCell(dr, "BRuleDesc"), FnCell(dr, "PrdId"), StrUsrId, StrDt)
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrSub & """" & StrKey, dr("BRuleId"))
                FnInsSubrule(StrUnqId, StrXml, dr("BRuleId"), StrUsrId, StrDt)
            End If
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the rule with its sub-rules (tables FRW_tBusnsRulesEnt and FRW_tBusnssubRules), "1" when there is none.</summary>
        Public Function FnSltMain(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Return FnRule(StrUnqId, StrBRuleId, "")
        End Function

        ''' <summary>As FnSltMain, for the new-entry fetch.</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Return FnSltMain(StrUnqId, StrBRuleId)
        End Function

        ''' <summary>As FnSltMain for an approved rule; "1" when there is none.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnRule(StrUnqId, StrBRuleId, " AND ""Approve"" = 'Y'")
        End Function

        ''' <summary>As FnSltMain, the rule's latest history version; "1" when it has none.</summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Dim StrLast As String = " WHERE ""BRuleId"" = $1 AND ""HistPKID"" = (SELECT max(""HistPKID"") FROM """ & StrHdr & "_H"" WHERE ""BRuleId"" = $1)"
            Return FnRtnRule(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrHdrCols & " FROM """ & StrHdr & "_H""" & StrLast, StrBRuleId).Tables(0),
                             objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrSubCols & " FROM """ & StrSub & "_H""" & StrLast & " ORDER BY ""SubRuleID""", StrBRuleId).Tables(0))
        End Function

        ''' <summary>"1" and SendToEdit, LstModBy and LstModDt of the rule, "0" when there is none.</summary>
        Public Function FnFetchRecStat(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Dim StrRet() As String = FuncGetheadStatus(StrUnqId, StrBRuleId)
            Return {If(StrRet(0) = "-1", "1", "0"), StrRet(1)}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the rule, "0" when there is none.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrHdr & """ WHERE ""BRuleId"" = $1", StrBRuleId)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" and the rule's BRuleId, BRuleDesc and PrdId; "0" and the message block with V017 when there is none.</summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BRuleId"", ""BRuleDesc"", ""PrdId"" FROM """ & StrHdr & """ WHERE ""BRuleId"" = $1", StrBRuleId & "")
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", StrLang, "MSG"), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrSub & """ WHERE ""BRuleId"" = $1", StrBRuleId)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrHdr & """ WHERE ""BRuleId"" = $1", StrBRuleId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Private Function FnRule(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrWhere As String) As String()
            Return FnRtnRule(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrHdrCols & " FROM """ & StrHdr & """ WHERE ""BRuleId"" = $1" & StrWhere, StrBRuleId).Tables(0),
                             objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrSubCols & " FROM """ & StrSub & """ WHERE ""BRuleId"" = $1 ORDER BY ""SubRuleID""", StrBRuleId).Tables(0))
        End Function

        ''' <summary>"-1" and the rule and its sub-rules as one DataSet, "1" when there is no rule row.</summary>
        Private Function FnRtnRule(ByVal dtHdr As DataTable, ByVal dtSub As DataTable) As String()
            If dtHdr.Rows.Count = 0 Then Return {"1", ""}
            Dim ds As New DataSet
            For Each dt As DataTable In {dtHdr, dtSub}
                Dim dtCopy As DataTable = dt.Copy
                dtCopy.TableName = If(dt Is dtHdr, StrHdr, StrSub)
                ds.Tables.Add(dtCopy)
            Next
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Private Function FnCell(ByVal dr As DataRow, ByVal StrCol As String) As Object
            Return If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)
        End Function
    End Class
End Namespace
