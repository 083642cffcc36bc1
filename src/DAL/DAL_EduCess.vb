Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the education cess upload screen: rows GLHeadId, DrCr, Amount, Narration,
    ''' posted to SAM_tCessUpldDtl. A bad row's GL head is empty, repeated in the batch or not a GL
    ''' head (SAM_tGLHeadMst), or its amount is not above zero. The batch has no purpose: it waits
    ''' under its narration (DPurpose) alone. Otherwise the flow is DAL_BRSUpload's.
    ''' </summary>
    Public Class DAL_EduCess
        Inherits DAL_BRSUpload

        Public Sub New()
            MyBase.New("SAM_tCessUpldDtl", "GLHeadId", "Amount", {"GLHeadId", "DrCr", "Amount numeric", "Narration"}, True, False, "SELECT ""GLHeadId"" FROM ""SAM_tGLHeadMst""")
        End Sub

        ''' <summary>
        ''' "A" posts the pending batch of the narration (header: business date, narration, rows,
        ''' credit and debit totals), "R" answers "-1" (FnReject has dropped it); element 1 of a posting is the number of rows.
        ''' </summary>
        Public Overrides Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrBusnsDt As String, ByVal StrNarr As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrTotDrAmt As String, ByVal StrMode As String) As String()
            Return FnPostPending(StrUnqId, StrNarr, StrUsrId, StrDt, Nothing, StrBusnsDt, StrNarr, StrTotRows, StrTotAmt, StrMode, StrTotDrAmt)
        End Function
    End Class
End Namespace
