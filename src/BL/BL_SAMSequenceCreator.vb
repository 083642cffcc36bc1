Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.BL
    ''' <summary>Checks of the sequence creator: whether a purpose has sequences defined.</summary>
    Public Class BL_SAMSequenceCreator
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>"-1" when the purpose has sequences; else "0" and the message block with V017.</summary>
        Public Function FnChkOperationID(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If FnHasSeq(StrUnqId, StrPurpose) Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", StrLang, "MSG"), "")}
        End Function

        ''' <summary>"-1" and the message block with V027 when the purpose has sequences; else "0" and the block unchanged.</summary>
        Public Function FnChkOperationIDExixts(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If Not FnHasSeq(StrUnqId, StrPurpose) Then Return {"0", StrErrMsg}
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "V027", "Validation", objTDll.FNReadResource("V027", StrLang, "MSG"), "")}
        End Function

        Private Function FnHasSeq(ByVal StrUnqId As String, ByVal StrPurpose As String) As Boolean
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Purpose"" FROM ""SAM_tSeqInitial"" WHERE ""Purpose"" = $1 LIMIT 1", StrPurpose & "").Tables(0).Rows.Count > 0
        End Function
    End Class
End Namespace
