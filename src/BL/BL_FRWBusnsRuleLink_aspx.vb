Namespace SAM.BL
    ''' <summary>Checks of the business rule link screen: whether a caller has links (as BL_SAMSequenceCreator checks a record), what a caller may be, and the grid of its rules.</summary>
    Public Class BL_FRWBusnsRuleLink_aspx
        Inherits BL_SAMSequenceCreator

        ''' <summary>
        ''' "-1" when the caller has links (the message block with V027 added, for a new entry),
        ''' "0" when it has none (with V017, for a modify or view).
        ''' </summary>
        Public Function FnChkCallerType(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkRec(New SAM.DAL.clsDAL_FRWBusnsRuleLink_aspx().FuncGetheadStatus(StrUnqId, StrCallerType & "", StrCallerTypeId & "")(0) = "-1", StrErrMsg, StrLang)
        End Function

        ''' <summary>
        ''' A caller is a menu (SAM_tMenu) or a business operation (SAM_tBusnsOprtnMst): "-1" when
        ''' the caller type id names one, else "0" and the message block with V002.
        ''' </summary>
        Public Function FnChkValidCallerTypeID(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""MnuId"" FROM ""SAM_tMenu"" WHERE ""MnuId"" = $1 UNION SELECT ""OprtnId"" FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", StrCallerTypeId & "")
            If ds.Tables(0).Rows.Count > 0 Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "Caller type id " & StrCallerTypeId, "", ""), "")}
        End Function

        ''' <summary>
        ''' The grid must hold at least one rule (V013), each a business rule of FRW_tBusnsRulesEnt
        ''' (V002): "-1" and the message block unchanged, or "0" and the block with the message.
        ''' </summary>
        Public Function FnGridValidation(ByVal StrUnqId As String, ByVal StrCallerType As String, ByVal StrCallerTypeId As String, ByVal StrXml As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim dtGrid As DataTable = New SAM.DAL.clsDAL_FRWBusnsRuleLink_aspx().FnGridRows(objTDll.FnXMLToDS(StrXml))
            If dtGrid.Rows.Count = 0 OrElse Not dtGrid.Columns.Contains("BruleId") Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "Business rule", "", ""), "")}
            End If
            For Each dr As DataRow In dtGrid.Rows
                If objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BRuleId"" FROM ""FRW_tBusnsRulesEnt"" WHERE ""BRuleId"" = $1", dr("BruleId") & "").Tables(0).Rows.Count = 0 Then
                    Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "Business rule " & dr("BruleId"), "", ""), "")}
                End If
            Next
            Return {"-1", StrErrMsg}
        End Function
    End Class
End Namespace
