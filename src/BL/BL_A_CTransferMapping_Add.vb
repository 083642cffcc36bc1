Namespace SAM.BL
    ''' <summary>Checks of the account-transfer mapping screen: whether an operation has a mapping (as BL_SAMSequenceCreator checks), and whether the operation is known.</summary>
    Public Class BL_A_CTransferMapping_Add
        Inherits BL_SAMSequenceCreator

        ''' <summary>"-1" and the message block with V027 when the operation has a mapping; else "0" and the block unchanged.</summary>
        Public Function FnChkComIDExist(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkOperationIDExixts(StrUnqId, StrOprtnId, StrErrMsg, StrLang)
        End Function

        ''' <summary>"-1" when the business operation exists (SAM_tBusnsOprtnMst); else "0" and the message block with V002.</summary>
        Public Function FnChkOperationIDValid(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""OprtnId"" FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", StrOprtnId & "")
            If ds.Tables(0).Rows.Count > 0 Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "Operation ID " & StrOprtnId, "", ""), "")}
        End Function

        ''' <summary>Whether the operation has a mapping.</summary>
        Protected Overrides Function FnHasRec(ByVal StrUnqId As String, ByVal StrOprtnId As String) As Boolean
            Return New SAM.DAL.clsDAL_A_CTransferMapping_Add().FuncGetheadStatus(StrUnqId, StrOprtnId)(0) = "-1"
        End Function
    End Class
End Namespace
