Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.BL
    ''' <summary>
    ''' Checks of the sequence creator: whether a purpose has sequences defined. The product link,
    ''' account-transfer mapping, business rule, business rule link, report definition and approval
    ''' level screens check their records the same way: they inherit this class and name the record
    ''' they look for.
    ''' </summary>
    Public Class BL_SAMSequenceCreator
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>"-1" when the purpose has sequences; else "0" and the message block with V017.</summary>
        Public Function FnChkOperationID(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If FnHasRec(StrUnqId, StrPurpose & "") Then Return {"-1", StrErrMsg}
            Return FnChkRec(False, StrErrMsg, StrLang)
        End Function

        ''' <summary>"-1" and the message block with V027 when the purpose has sequences; else "0" and the block unchanged.</summary>
        Public Function FnChkOperationIDExixts(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If Not FnHasRec(StrUnqId, StrPurpose & "") Then Return {"0", StrErrMsg}
            Return FnChkRec(True, StrErrMsg, StrLang)
        End Function

        ''' <summary>
        ''' "-1" when the record of the key exists (the message block with V027 added, for a new
        ''' entry), "0" when it does not (with V017, for a modify or view): the product link and
        ''' business rule screens' check of their product or rule.
        ''' </summary>
        Public Function FnChkPrd(ByVal StrUnqId As String, ByVal StrKey As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkRec(FnHasRec(StrUnqId, StrKey & ""), StrErrMsg, StrLang)
        End Function

        ''' <summary>Whether the screen's record of the key given is stored.</summary>
        Protected Overridable Function FnHasRec(ByVal StrUnqId As String, ByVal StrKey As String) As Boolean
            Return New SAM.DAL.DAL_SAMSequenceCreator().FuncGetheadStatus(StrUnqId, StrKey)(0) = "-1"
        End Function

        ''' <summary>
        ''' "-1" and the message block with V027 when the record is stored (for a new entry), "0"
        ''' and the block with V017 when it is not (for a modify or view).
        ''' </summary>
        Protected Function FnChkRec(ByVal BlnHas As Boolean, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim StrCode As String = If(BlnHas, "V027", "V017")
            Return {If(BlnHas, "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function
    End Class
End Namespace
