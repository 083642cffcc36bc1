''' <summary>
''' Data access of the receipt-number screen: the receipt fields of the certificate details of a
''' deposit account, kept with the marking screen's (DAL_FMarking).
''' </summary>
Public Class DAL_ReceiptNoModification
    Inherits DAL_FMarking

    ''' <summary>The stored record of the account: "-1" and its row, or "0".</summary>
    Public Overloads Function FnGetARCAmt(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrAcctId As String) As String()
        Return FnGetARCAmt(StrUnqId, StrBrId, StrPrdId, StrAcctId, "")
    End Function
End Class
