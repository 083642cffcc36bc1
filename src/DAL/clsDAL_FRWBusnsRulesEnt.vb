Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business rule screen: a rule (FRW_tBusnsRulesEnt, keyed by BRuleId, with
    ''' the record status) and its sub-rules (FRW_tBusnssubRules, one row a sub-rule); their history
    ''' in FRW_tBusnsRulesEnt_H and FRW_tBusnssubRules_H, one version a HistPKID. The screen sends
    ''' the sub-rules as the grid XML in TBLCONTROL.GRDSubRules_GrdXml and gets the stored rule back
    ''' as a DataSet of the two tables. The rule is kept as clsDAL_A_CTransferMapping_Add keeps a
    ''' record, the status on its header row.
    ''' </summary>
    Public Class clsDAL_FRWBusnsRulesEnt
        Inherits clsDAL_A_CTransferMapping_Add

        Private Const StrSubCols As String = """BRuleId"", ""SubRuleID"", ""SubRuleDesc"", ""FldName"", ""Oprtr"", ""FldVal"""
        Protected Overrides ReadOnly Property StrTbl As String = "FRW_tBusnsRulesEnt"
        Protected Overrides ReadOnly Property StrKeyCols As String() = {"BRuleId"}
        Protected Overrides ReadOnly Property StrRowCols As String() = {"BRuleDesc", "PrdId"}
        Protected Overrides ReadOnly Property BlnSrlNo As Boolean = False
        Protected Overrides ReadOnly Property StrOrder As String = """BRuleId"""
        Protected Overrides ReadOnly Property StrGrid As String = "GRDSubRules_GrdXml"
        Protected Overrides ReadOnly Property StrSubTbl As String = "FRW_tBusnssubRules"

        ''' <summary>
        ''' Inserts the rule of row 0 of FRW_tBusnsRulesEnt with the grid's sub-rules, awaiting
        ''' approval: "-1", or "0" when the rule exists.
        ''' </summary>
        Public Shadows Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(StrTbl).Rows(0)
            If FnInsHdr(StrUnqId, dr, StrUsrId, StrDt) = 0 Then Return {"0", ""}
            Return FnInsSubrule(StrUnqId, StrXml, dr("BRuleId"), StrUsrId, StrDt)
        End Function

        ''' <summary>
        ''' Inserts the sub-rules of the grid XML (TBLCONTROL.GRDSubRules_GrdXml) for the rule given;
        ''' a row without a SubRuleID takes its place in the grid. "-1", or "0" when one already exists.
        ''' </summary>
        Public Function FnInsSubrule(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrBRuleId As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Return FnInsSubRows(StrUnqId, objTDll.FnXMLToDS(StrXml), StrBRuleId)
        End Function

        ''' <summary>As FnInsSubrule, the grid of a screen DataSet.</summary>
        Private Function FnInsSubRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal StrBRuleId As String) As String()
            Dim dtGrid As DataTable = FnGridRows(ds)
            For IntI As Integer = 0 To dtGrid.Rows.Count - 1
                Dim dr As DataRow = dtGrid.Rows(IntI)
                Dim StrSubId As String = FnCell(dr, "SubRuleID") & ""
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrSubTbl & """ (" & StrSubCols & ") VALUES ($1, $2, $3, $4, $5, $6) ON CONFLICT DO NOTHING",
                                                                StrBRuleId, If(StrSubId = "", CStr(IntI + 1), StrSubId), FnCell(dr, "SubRuleDesc"), FnCell(dr, "FldName"), FnCell(dr, "Oprtr"), FnCell(dr, "FldVal"))
                If IntRows = 0 Then Return {"0", ""}
            Next
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the rule with its sub-rules (tables FRW_tBusnsRulesEnt and FRW_tBusnssubRules), "1" when there is none.</summary>
        Public Function FnSltMain(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Return FnSelectHdr(StrUnqId, {StrBRuleId}, "", StrSubCols, """SubRuleID""")
        End Function

        ''' <summary>As FnSltMain, for the new-entry fetch.</summary>
        Public Shadows Function FnSelect(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Return FnSltMain(StrUnqId, StrBRuleId)
        End Function

        ''' <summary>As FnSltMain for an approved rule; "1" when there is none.</summary>
        Public Shadows Function FnViewSelect(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnSelectHdr(StrUnqId, {StrBRuleId}, " AND ""Approve"" = 'Y'", StrSubCols, """SubRuleID""")
        End Function

        ''' <summary>As FnSltMain, the rule's latest history version; "1" when it has none.</summary>
        Public Overrides Function FnSelect_H(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Return FnSelectHdr_H(StrUnqId, {StrBRuleId}, StrSubCols, """SubRuleID""")
        End Function

        ''' <summary>"1" and SendToEdit, LstModBy and LstModDt of the rule, "0" when there is none.</summary>
        Public Function FnFetchRecStat(ByVal StrUnqId As String, ByVal StrBRuleId As String) As String()
            Dim StrRet() As String = FuncGetheadStatus(StrUnqId, StrBRuleId)
            Return {If(StrRet(0) = "-1", "1", "0"), StrRet(1)}
        End Function

        ''' <summary>"-1" and the rule's BRuleId, BRuleDesc and PrdId; "0" and the message block with V017 when there is none.</summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BRuleId"", ""BRuleDesc"", ""PrdId"" FROM """ & StrTbl & """" & StrKey, StrBRuleId & "")
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", StrLang, "MSG"), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The approving side of FnUpdate: the XML's rule is stored as approved, its sub-rules replacing the stored ones.</summary>
        Protected Overrides Sub FnPutApproved(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal drOld As DataRow, ByVal StrUsrId As String, ByVal StrDt As String)
            FnApproveHdr(StrUnqId, ds, ObjKeys, StrUsrId, StrDt)
            FnInsSubRows(StrUnqId, ds, ObjKeys(0))
        End Sub
    End Class
End Namespace
