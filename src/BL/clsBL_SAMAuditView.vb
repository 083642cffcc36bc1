Namespace SAM.BL
    ''' <summary>Checks of the audit view screen, which shows a change that awaits approval in the unauthorised store.</summary>
    Public Class clsBL_SAMAuditView
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The audit entry named by HDU_PK_ID (TBLCONTROLDEF) must be given (V013) and be a pending
        ''' entry (V017): "-1" and an empty message block, else "0" and the message block.
        ''' </summary>
        Public Function FnChkValidAuditBL(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Dim StrPKID As String = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") & ""
            If StrPKID = "" Then Return {"0", objXMLMsg.FuncAppendMessage("", "V013", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Audit entry", objTDll.FNReadResource("V013", "en-US")))}
            If objuna.FnGETUnAuth(StrUnqId, StrPKID)(0) = "0" Then Return {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US"))}
            Return {"-1", ""}
        End Function
    End Class
End Namespace
