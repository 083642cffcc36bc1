Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
''' <summary>
''' Checks of the marking screen on the branch, product and account of a record. A failed check
''' answers "0" and the message block with the check's message, named by the field's caption.
''' </summary>
Public Class BL_FMarking
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage
    Private Const StrTbl As String = "DEP_tDupCertDetl"

    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' IntChk 1: the value is a known branch; 2: a known product; 3: an account of the branch and
    ''' product, and active. "-1", or "0" and V002 (unknown branch or product), V031 (no such
    ''' account) or V274 (account not active).
    ''' </summary>
    Public Function FnChk_BrdPrdAcct(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrValue As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal IntChk As Integer) As String()
        Select Case IntChk
            Case 1
                If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrValue).Tables(0).Rows.Count = 0 Then Return FnFail(StrErrMsg, "V002", "BrID", StrLang)
            Case 2
                If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""DEP_tPrdMst"" WHERE ""PrdID"" = $1", StrValue).Tables(0).Rows.Count = 0 Then Return FnFail(StrErrMsg, "V002", "PrdID", StrLang)
            Case Else
                Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Status"" FROM ""DEP_tAcctMst"" WHERE ""BrID"" = $1 AND ""PrdID"" = $2 AND ""AcctID"" = $3", StrBrId, StrPrdId, StrValue)
                If ds.Tables(0).Rows.Count = 0 Then Return FnFail(StrErrMsg, "V031", "AcctID", StrLang)
                If ds.Tables(0).Rows(0)(0) & "" <> "A" Then Return FnFail(StrErrMsg, "V274", "AcctID", StrLang)
        End Select
        Return {"-1", StrErrMsg}
    End Function

    ''' <summary>
    ''' For a new record (StrOprtn N) the account must have none yet (else V023); otherwise it must
    ''' have one (else V017). "-1", or "0" and the message.
    ''' </summary>
    Public Function FnChkARCAcctID(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrAcctId As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal StrOprtn As String) As String()
        Dim BlnExists As Boolean = objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM """ & StrTbl & """ WHERE ""BrID"" = $1 AND ""PrdID"" = $2 AND ""AcctID"" = $3", StrBrId, StrPrdId, StrAcctId).Tables(0).Rows.Count > 0
        If StrOprtn = "N" AndAlso BlnExists Then Return FnFail(StrErrMsg, "V023", "AcctID", StrLang)
        If StrOprtn <> "N" AndAlso Not BlnExists Then Return FnFail(StrErrMsg, "V017", "AcctID", StrLang)
        Return {"-1", StrErrMsg}
    End Function

    Private Function FnFail(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal StrCol As String, ByVal StrLang As String) As String()
        Dim StrCaption As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrTbl, StrCol)
        Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrCaption, objTDll.FNReadResource(StrCode, StrLang, "MSG")), StrCaption)}
    End Function
End Class
