Namespace SAM.BL
    ''' <summary>Checks of the business rule screen: whether a rule exists (as BL_SAMSequenceCreator checks a record).</summary>
    Public Class BL_FRWBusnsRulesEnt
        Inherits BL_SAMSequenceCreator

        ''' <summary>
        ''' "-1" when the rule exists (the message block with V027 added, for a new entry), "0" when
        ''' it does not (with V017, for a modify or view).
        ''' </summary>
        Public Function FnChkPrd(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkRec(FnHasRec(StrUnqId, StrBRuleId & ""), StrErrMsg, StrLang)
        End Function

        ''' <summary>As FnChkPrd: the new entry's check that the rule id is not taken.</summary>
        Public Function FnChkBruleID(ByVal StrUnqId As String, ByVal StrBRuleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkPrd(StrUnqId, StrBRuleId, StrErrMsg, StrLang)
        End Function

        ''' <summary>Whether the rule exists.</summary>
        Protected Overrides Function FnHasRec(ByVal StrUnqId As String, ByVal StrBRuleId As String) As Boolean
            Return New SAM.DAL.clsDAL_FRWBusnsRulesEnt().FuncGetheadStatus(StrUnqId, StrBRuleId)(0) = "-1"
        End Function
    End Class
End Namespace
