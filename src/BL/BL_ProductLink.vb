Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.BL
    ''' <summary>Checks of the product link screen: whether a product has links, and the grid of its GL heads.</summary>
    Public Class BL_ProductLink
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' "-1" when the product has links (the message block with V027 added, for a new entry),
        ''' "0" when it has none (with V017, for a modify or view).
        ''' </summary>
        Public Function FnChkPrd(ByVal StrUnqId As String, ByVal StrPrdId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""PrdId"" FROM ""SAM_tPrdGlLnk"" WHERE ""PrdId"" = $1 LIMIT 1", StrPrdId & "")
            Dim StrCode As String = If(ds.Tables(0).Rows.Count > 0, "V027", "V017")
            Return {If(StrCode = "V027", "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function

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
    End Class
End Namespace
