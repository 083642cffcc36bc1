Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the refinance upload: rows Pk_Id (the key), AcctId and Amount, posted to
    ''' SAM_tRefinUpldDtl; a row needs its account, and the value date lies in the business date's
    ''' month, not after it (a claim is for the running month). The flow is DAL_ROIUpload's.
    ''' </summary>
    Public Class DAL_RefinUpload
        Inherits DAL_ROIUpload

        Public Sub New()
            MyBase.New("SAM_tRefinUpldDtl", {"Pk_Id text", "AcctId text", "Amount numeric"}, "Pk_Id", "Amount", "trim(""AcctId"") = ''",
                       "$1::date BETWEEN date_trunc('month', ""BussDt""::date) AND ""BussDt""::date")
        End Sub
    End Class
End Namespace
