Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the service tax upload: rows RowNumber (the key), GLHeadId, DrCr (D or C) and
    ''' Amount, posted to SAM_tSTaxUpldDtl. The flow is DAL_ROIUpload's, with the batch kept under its
    ''' DPurpose alone and its header dated the business date; the TDS and sweep uploads inherit it.
    ''' </summary>
    Public Class DAL_ServiceTax
        Inherits DAL_ROIUpload

        Public Sub New()
            Me.New("SAM_tSTaxUpldDtl", {"RowNumber text", "GLHeadId text", "DrCr text", "Amount numeric"}, "Amount", """DrCr"" NOT IN ('D', 'C')")
        End Sub

        ''' <summary>A screen of this kind: as DAL_ROIUpload's, with the key RowNumber, a GL head that a row needs, and DAL_BRSUpload's value date.</summary>
        Protected Sub New(ByVal StrDtlTbl As String, ByVal StrCols() As String, ByVal StrAmtCol As String, ByVal StrBadSql As String)
            MyBase.New(StrDtlTbl, StrCols, "RowNumber", StrAmtCol, "trim(""GLHeadId"") = '' OR " & StrBadSql, "")
        End Sub

        ''' <summary>"A" posts the pending batch of the DPurpose given with its header, "R" posts nothing; see DAL_BRSUpload.</summary>
        Public Overrides Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrBusnsDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrTotDrAmt As String, ByVal StrMode As String) As String()
            Return FnPostPending(StrUnqId, StrDPurpose, StrUsrId, StrDtTime, Nothing, StrBusnsDt, StrDPurpose, StrTotRows, StrTotAmt, StrMode, StrTotDrAmt)
        End Function
    End Class
End Namespace
