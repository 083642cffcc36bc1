Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace SAM.BL
    ''' <summary>Business checks of the general codes screen on the codes (SAM_tGeneral).</summary>
    Public Class BL_SAM_General
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New clsXMLMessage

        ''' <summary>
        ''' Whether the screen's code is still free: "-1" with V031 when no code of that name is
        ''' stored, "0" with V013 when it is empty and with V023 when it is stored; element 1 is the
        ''' screen XML with the message.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim StrCode As String = ds.Tables("SAM_tGeneral").Rows(0)("Code") & ""
            Dim StrStatus As String = "0"
            Dim StrMsgCode As String = "V013"
            If StrCode <> "" Then
                Dim BlnStored As Boolean = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Code"" FROM ""SAM_tGeneral"" WHERE ""Code"" = $1", StrCode).Tables(0).Rows.Count > 0
                StrStatus = If(BlnStored, "0", "-1")
                StrMsgCode = If(BlnStored, "V023", "V031")
            End If
            Dim StrText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tGeneral", "Code"), objTDll.FNReadResource(StrMsgCode, objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"))
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "VALIDATION", StrText, "")
            Return {StrStatus, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
        End Function

        Public Property ScrXmlSchema As String

        Public Property ScrXmlCaption As String
    End Class
End Namespace
