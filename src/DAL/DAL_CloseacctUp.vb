Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the account closure upload screen: rows Acctid, CloseDt, Reason, posted to
    ''' SAM_tCloseAcctUpldDtl. A bad row's account is empty, repeated, not an open account
    ''' (DEP_tAcctMst) or already posted for closure. The flow is DAL_BRSUpload's.
    ''' </summary>
    Public Class DAL_CloseacctUp
        Inherits DAL_BRSUpload

        Public Sub New()
            MyBase.New("SAM_tCloseAcctUpldDtl", "Acctid", "", {"Acctid", "CloseDt", "Reason"}, True, True, "SELECT ""AcctID"" FROM ""DEP_tAcctMst"" WHERE ""Status"" = 'A'")
        End Sub
    End Class
End Namespace
