Namespace SysAdmin_BL
    ''' <summary>Checks of the business-operation details screen.</summary>
    Public Class clsBL_BODetails_add
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The key of the screen XML (OprtngBrId, OprtnId): "-1" and V027 when its profile is stored,
        ''' else "0" and V017, each added to the message block given.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tBusnsOprtnBrchProfile"" WHERE ""OprtngBrId"" = $1 AND ""OprtnId"" = $2", dr("OprtngBrId") & "", dr("OprtnId") & "").Tables(0).Rows.Count > 0 Then
                Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "V027", "VALIDATION", objTDll.FNReadResource("V027", StrLang))}
            End If
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", StrLang))}
        End Function
    End Class
End Namespace
