Namespace SAM.BL
    ''' <summary>Checks of the product link screen: whether a product has links (FnChkPrd of BL_SAMSequenceCreator), and the grid of its GL heads.</summary>
    Public Class BL_ProductLink
        Inherits BL_SAMSequenceCreator

        ''' <summary>
        ''' The grid must hold at least one GL head (V013), each known to SAM_tGLHeadMst (V002):
        ''' "-1" and the message block unchanged, or "0" and the block with the message.
        ''' </summary>
        Public Function FnGridValidation(ByVal StrUnqId As String, ByVal StrPrdId As String, ByVal StrXml As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim objDAL As New SAM.DAL.ClsDAL_ProductLink
            Dim dtGrid As DataTable = objDAL.FnGridRows(objTDll.FnXMLToDS(StrXml))
            If dtGrid.Rows.Count = 0 OrElse Not dtGrid.Columns.Contains("GLHeadId") Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "GL head", "", ""), "")}
            End If
            For Each dr As DataRow In dtGrid.Rows
                Dim StrRet() As String = objDAL.FnGetHeadDetails(StrUnqId, dr("GLHeadId") & "", StrErrMsg, StrLang)
                If StrRet(0) <> "-1" Then Return StrRet
            Next
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>Whether the product has links.</summary>
        Protected Overrides Function FnHasRec(ByVal StrUnqId As String, ByVal StrPrdId As String) As Boolean
            Return New SAM.DAL.ClsDAL_ProductLink().FuncGetheadStatus(StrUnqId, StrPrdId)(0) = "-1"
        End Function
    End Class
End Namespace
