Namespace SAM.BL
    ''' <summary>Checks of the approval levels screen: the branch, and the grid of levels.</summary>
    Public Class clsBL_OprtnLvls
        Inherits BL_SAMSequenceCreator

        ''' <summary>"1" when the screen's branch (SAM_tBusnsOprtnLvls.BrID) is a branch of SAM_tBrMst; else "0" and a message block with V002.</summary>
        Public Function FnRecValdtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim StrBrId As String = objTDll.FnXMLToDS(StrXml).Tables("SAM_tBusnsOprtnLvls").Rows(0)("BrID") & ""
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId).Tables(0).Rows.Count > 0 Then Return {"1", ""}
            Return {"0", objXMLMsg.FuncAppendMessage("", "V002", "Validation", objXMLMsg.FnGetMsg("V002", "en-US", "Branch " & StrBrId, "", ""), "")}
        End Function

        ''' <summary>
        ''' The grid must hold at least one level (V013); each names a business operation of
        ''' SAM_tBusnsOprtnMst (V002) and needs more than zero approvals (V082). "-1", or "0" and a
        ''' message block with the message.
        ''' </summary>
        Public Function FnGridvalidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim dtGrid As DataTable = New SAM.DAL.clsDAL_OprtnLvls().FnLvlRows(objTDll.FnXMLToDS(StrXml))
            If dtGrid.Rows.Count = 0 OrElse Not dtGrid.Columns.Contains("OperationID") Then Return FnMsg("V013", "Approval levels")
            For Each dr As DataRow In dtGrid.Rows
                If objtxn.FuncExecuteDS(StrUnqId, "SELECT ""OprtnId"" FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", dr("OperationID") & "").Tables(0).Rows.Count = 0 Then Return FnMsg("V002", "Operation " & dr("OperationID"))
                Dim IntLvls As Integer
                If dtGrid.Columns.Contains("ApprvLvls") AndAlso Not (Integer.TryParse(dr("ApprvLvls") & "", IntLvls) AndAlso IntLvls > 0) Then Return FnMsg("V082", "Approval levels")
            Next
            Return {"-1", ""}
        End Function

        Private Function FnMsg(ByVal StrCode As String, ByVal StrParam As String) As String()
            Return {"0", objXMLMsg.FuncAppendMessage("", StrCode, "Validation", objXMLMsg.FnGetMsg(StrCode, "en-US", StrParam, "", ""), "")}
        End Function
    End Class
End Namespace
