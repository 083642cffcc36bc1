Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the corporate account upload screen: rows Acctid, CorpId, CorpName, posted to
    ''' SAM_tCorpAcctUpldDtl. A bad row's account is empty, repeated, not an account
    ''' (DEP_tAcctMst) or already posted as a corporate account. The flow is DAL_BRSUpload's.
    ''' </summary>
    Public Class DAL_CoroacctUp
        Inherits DAL_BRSUpload

        Public Sub New()
            MyBase.New("SAM_tCorpAcctUpldDtl", "Acctid", "", {"Acctid", "CorpId", "CorpName"}, True, True, "SELECT ""AcctID"" FROM ""DEP_tAcctMst""")
        End Sub
    End Class
End Namespace
