Namespace SAM.BL
    ''' <summary>
    ''' Checks of the charges linked to a business operation. Each answers "-1" or "0" with the
    ''' message block given, to which a failing check adds its message.
    ''' </summary>
    Public Class clsBL_ChrgBOLnk
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objDAL As New SAM.DAL.clsDAL_ChrgBOLnk
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" and V027 when the link is stored, else "0" and V017.</summary>
        Public Function FngetPrd(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrVrsnNo As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If objDAL.FuncGetheadStatus(StrUnqId, StrOprtnId, StrVrsnNo, False)(0) = "-1" Then Return {"-1", FnMsg(StrErrMsg, "V027", "", StrLang)}
            Return {"0", FnMsg(StrErrMsg, "V017", "", StrLang)}
        End Function

        ''' <summary>
        ''' With BlnOprtn, the business operation must exist (V031); without, the link must not be
        ''' stored yet (V027).
        ''' </summary>
        Public Function FnChkPrd(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrVrsnNo As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal BlnOprtn As Boolean) As String()
            If BlnOprtn Then
                If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", StrOprtnId).Tables(0).Rows.Count = 0 Then Return {"0", FnMsg(StrErrMsg, "V031", "Business operation", StrLang)}
            ElseIf objDAL.FuncGetheadStatus(StrUnqId, StrOprtnId, StrVrsnNo, False)(0) = "-1" Then
                Return {"0", FnMsg(StrErrMsg, "V027", "", StrLang)}
            End If
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>
        ''' The charges of the screen XML: at least one (V013), each a charge of SAM_tChargeEntity
        ''' (V031), once only (V023), with an amount of zero or more (V002).
        ''' </summary>
        Public Function FnGridValidChrBOLnk(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrXml As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal StrMode As String) As String()
            Dim drChrgs() As DataRow = objDAL.FnGridRows(objTDll.FnXMLToDS(StrXml))
            If drChrgs.Length = 0 Then Return {"0", FnMsg(StrErrMsg, "V013", "Charge", StrLang)}
            Dim LstSeen As New List(Of String)
            For Each dr As DataRow In drChrgs
                Dim DblAmt As Double
                If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tChargeEntity"" WHERE ""ChrgID"" = $1", dr("ChrgID") & "").Tables(0).Rows.Count = 0 Then Return {"0", FnMsg(StrErrMsg, "V031", "Charge " & dr("ChrgID"), StrLang)}
                If LstSeen.Contains(dr("ChrgID") & "") Then Return {"0", FnMsg(StrErrMsg, "V023", "Charge " & dr("ChrgID"), StrLang)}
                If Not Double.TryParse(dr("ChrgAmt") & "", DblAmt) OrElse DblAmt < 0 Then Return {"0", FnMsg(StrErrMsg, "V002", "Charge amount", StrLang)}
                LstSeen.Add(dr("ChrgID") & "")
            Next
            Return {"-1", StrErrMsg}
        End Function

        Private Function FnMsg(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal StrParam As String, ByVal StrLang As String) As String
            Return objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrParam, objTDll.FNReadResource(StrCode, StrLang)))
        End Function
    End Class
End Namespace
