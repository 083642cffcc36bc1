Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business rule link screen: the business rules (FRW_tBusnsRulesEnt)
    ''' linked to a caller (FRW_tBRuleLnk, keyed by CallerType and CallerTypeId, one row a rule with
    ''' its success and failure actions; history FRW_tBRuleLnk_H, one version a HistPKID). The
    ''' screen sends the links as the grid XML in TBLCONTROL.GRDBRDetails_GrdXml and gets them back
    ''' there. The record is kept as clsDAL_A_CTransferMapping_Add keeps it; its key has two columns.
    ''' </summary>
    Public Class clsDAL_FRWBusnsRuleLink_aspx
        Inherits clsDAL_A_CTransferMapping_Add

        Protected Overrides ReadOnly Property StrTbl As String = "FRW_tBRuleLnk"
        Protected Overrides ReadOnly Property StrKeyCols As String() = {"CallerType", "CallerTypeId"}
        Protected Overrides ReadOnly Property StrRowCols As String() = {"BruleId", "SuccessAction", "FailureAction"}
        Protected Overrides ReadOnly Property StrGrid As String = "GRDBRDetails_GrdXml"

        ''' <summary>"-1" and the caller's rules as grid XML (none: an empty grid).</summary>
        Public Shadows Function FnSelect(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String) As String()
            Return FnSelectGrid(StrUnqId, {StrCallerType, StrCallerTypeId})
        End Function

        ''' <summary>As FnSelect for an approved record; else "0" and the message block with P019.</summary>
        Public Shadows Function FnViewSelect(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnViewGrid(StrUnqId, {StrCallerType, StrCallerTypeId}, StrErrMsg, StrLang)
        End Function

        ''' <summary>
        ''' Puts the rules of the history version StrHistPKID as grid XML into the screen's
        ''' TBLCONTROL.GRDBRDetails_GrdXml: "-1", or "0" and the DataSet unchanged when there is none.
        ''' </summary>
        Public Shadows Function FnSelect_H(ByVal StrUnqId As String, ByVal StrHistPKID As String, ByVal ds As DataSet) As String()
            Dim StrRet() As String = MyBase.FnSelect_H(StrUnqId, StrHistPKID)
            If StrRet(0) <> "-1" Then Return {"0", ""}
            ds.Tables("TBLCONTROL").Rows(0)(StrGrid) = StrRet(1)
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.</summary>
        Public Shadows Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String) As String()
            Return FnStatus(StrUnqId, {StrCallerType, StrCallerTypeId})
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

        Public Shadows Function FnDelete(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String) As String()
            Return FnDeleteRec(StrUnqId, {StrCallerType, StrCallerTypeId})
        End Function
    End Class
End Namespace
