Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the interest difference upload screen: rows Acctid, FromDt, ToDt, DrCr,
    ''' IntDiff, posted to SAM_tDiffIntUpldDtl. A bad row's account is empty, repeated in the batch or
    ''' not an account (DEP_tAcctMst), or its difference is not above zero. The flow is DAL_BRSUpload's.
    ''' </summary>
    Public Class DAL_DiffintereUp
        Inherits DAL_BRSUpload

        Public Sub New()
            MyBase.New("SAM_tDiffIntUpldDtl", "Acctid", "IntDiff", {"Acctid", "FromDt", "ToDt", "DrCr", "IntDiff numeric"}, True, False, "SELECT ""AcctID"" FROM ""DEP_tAcctMst""")
        End Sub
    End Class
End Namespace
