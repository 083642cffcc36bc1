Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.BL
    ''' <summary>Checks of the account-transfer mapping screen: whether an operation has a mapping, and whether the operation is known.</summary>
    Public Class BL_A_CTransferMapping_Add
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>"-1" and the message block with V027 when the operation has a mapping; else "0" and the block unchanged.</summary>
        Public Function FnChkComIDExist(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If Not FnHasMapping(StrUnqId, StrOprtnId) Then Return {"0", StrErrMsg}
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "V027", "Validation", objTDll.FNReadResource("V027", StrLang, "MSG"), "")}
        End Function

        ''' <summary>As FnChkComIDExist: the new entry's check that the operation has no mapping yet.</summary>
        Public Function FnChkOperationIDExixts(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkComIDExist(StrUnqId, StrOprtnId, StrErrMsg, StrLang)
        End Function

        ''' <summary>"-1" when the operation has a mapping; else "0" and the message block with V017.</summary>
        Public Function FnChkOperationID(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If FnHasMapping(StrUnqId, StrOprtnId) Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", StrLang, "MSG"), "")}
        End Function

        ''' <summary>"-1" when the business operation exists (SAM_tBusnsOprtnMst); else "0" and the message block with V002.</summary>
        Public Function FnChkOperationIDValid(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""OprtnId"" FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", StrOprtnId & "")
            If ds.Tables(0).Rows.Count > 0 Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "Operation ID " & StrOprtnId, "", ""), "")}
        End Function

        Private Function FnHasMapping(ByVal StrUnqId As String, ByVal StrOprtnId As String) As Boolean
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""OprtnID"" FROM ""SAM_tBusnsAcctTrfmapng"" WHERE ""OprtnID"" = $1 LIMIT 1", StrOprtnId & "").Tables(0).Rows.Count > 0
        End Function
    End Class
End Namespace
