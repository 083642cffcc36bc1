Namespace SAM.BL
    ''' <summary>Checks of the business rule screen: whether a rule exists (FnChkPrd of BL_SAMSequenceCreator).</summary>
    Public Class BL_FRWBusnsRulesEnt
        Inherits BL_SAMSequenceCreator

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
