Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace BRValidation
    ''' <summary>Business-rule checks that screens run on a record before it is saved.</summary>
    Public Class ClsBRValidation
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' Checks the screen XML (bare, or as the first element inside a ROOTNODE element) against
        ''' the business rules of the menu (SAM_tBusnsRuleChk): the value of each rule's table and
        ''' column compared with the rule's value by its operator (=, &lt;&gt;, &gt;, &lt;, &gt;=,
        ''' &lt;=; as numbers when both are numbers). "-1" when every rule holds, a rule that may be
        ''' overridden counting as holding when BlnAllowOverride; else "0" and a message block with
        ''' each failed rule's message, named by the column's caption.
        ''' </summary>
        Public Function FnBrValidation(ByVal StrMnuId As String, ByVal StrXml As String, ByVal StrMode As String, ByVal StrUnqId As String, ByVal StrLang As String, ByVal BlnAllowOverride As Boolean, ByVal StrCaptionXml As String, ByVal StrRsvd1 As String, ByVal StrRsvd2 As String, ByVal StrRsvd3 As String, ByVal StrRsvd4 As String) As String()
            Dim objXMLMsg As New clsXMLMessage
            Dim objDoc As New Xml.XmlDocument
            objDoc.LoadXml(StrXml)
            Dim dsRule As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""TblName"", ""ColName"", ""Oprtr"", ""RuleVal"", ""MsgCode"", ""Overridable"" FROM ""SAM_tBusnsRuleChk"" WHERE ""MnuId"" = $1 ORDER BY ""RuleId""", StrMnuId)
            Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
            Dim StrStatus As String = "-1"
            For Each dr As DataRow In dsRule.Tables(0).Rows
                Dim objNode As Xml.XmlNode = objDoc.SelectSingleNode("//" & dr("TblName") & "/" & dr("ColName"))
                If FnHolds(If(objNode Is Nothing, "", objNode.InnerText), dr("Oprtr"), dr("RuleVal") & "") Then Continue For
                If BlnAllowOverride AndAlso dr("Overridable") & "" = "Y" Then Continue For
                Dim StrCaption As String = clsXMLMessage.FnReadCaption(StrCaptionXml, dr("TblName"), dr("ColName"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dr("MsgCode"), "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrCaption, objTDll.FNReadResource(dr("MsgCode"), StrLang, "MSG")), StrCaption)
                StrStatus = "0"
            Next
            Return {StrStatus, StrErrMsg}
        End Function

        Private Function FnHolds(ByVal StrValue As String, ByVal StrOprtr As String, ByVal StrRuleVal As String) As Boolean
            Dim DecValue, DecRule As Decimal
            Dim IntCmp As Integer
            If Decimal.TryParse(StrValue, DecValue) AndAlso Decimal.TryParse(StrRuleVal, DecRule) Then
                IntCmp = DecValue.CompareTo(DecRule)
            Else
                IntCmp = String.CompareOrdinal(StrValue, StrRuleVal)
            End If
            Select Case StrOprtr
                Case "=" : Return IntCmp = 0
                Case "<>" : Return IntCmp <> 0
                Case ">" : Return IntCmp > 0
                Case "<" : Return IntCmp < 0
                Case ">=" : Return IntCmp >= 0
                Case Else : Return IntCmp <= 0
            End Select
        End Function
    End Class
End Namespace
