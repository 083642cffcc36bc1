Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.BL
    ''' <summary>Checks of the business rule screen: whether a rule exists.</summary>
    Public Class BL_FRWBusnsRulesEnt
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' "-1" when the rule exists (the message block with V027 added, for a new entry), "0" when
        ''' it does not (with V017, for a modify or view).
        ''' </summary>
        Public Function FnChkPrd(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BRuleId"" FROM ""FRW_tBusnsRulesEnt"" WHERE ""BRuleId"" = $1", StrBRuleId & "")
            Dim StrCode As String = If(ds.Tables(0).Rows.Count > 0, "V027", "V017")
            Return {If(StrCode = "V027", "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function

        ''' <summary>As FnChkPrd: the new entry's check that the rule id is not taken.</summary>
        Public Function FnChkBruleID(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkPrd(StrUnqId, StrBRuleId, StrErrMsg, StrLang)
        End Function
    End Class
End Namespace
