Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the NHB refinance claim upload screen: rows Acctid, ClaimAmt, ClaimDt, posted to
    ''' SAM_tNHBClaimUpldDtl. The flow (value date, approval posting, rejection, the file name check)
    ''' is DAL_NachUpload's; View reports a row by Acctid.
    ''' </summary>
    Public Class DAL_NHBClaim
        Inherits DAL_NachUpload

        Public Sub New()
            MyBase.New("SAM_tNHBClaimUpldDtl", "Acctid", "ClaimAmt", False, {"Acctid", "ClaimAmt", "ClaimDt"})
        End Sub
    End Class
End Namespace
