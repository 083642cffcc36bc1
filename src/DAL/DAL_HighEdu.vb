Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the higher education upload screen: rows GLHeadId, Acctid, DrCr, Amount,
    ''' Narration, posted to SAM_tHighEduUpldDtl; View reports a row by GLHeadId. The flow is
    ''' DAL_NachUpload's, with the pending batch kept under its file name alone.
    ''' </summary>
    Public Class DAL_HighEdu
        Inherits DAL_NachUpload

        Public Sub New()
            MyBase.New("SAM_tHighEduUpldDtl", "GLHeadId", "Amount", False, {"GLHeadId", "Acctid", "DrCr", "Amount", "Narration"})
        End Sub

        ''' <summary>The tables of a screen that shares this flow (see DAL_NachUpload).</summary>
        Protected Sub New(ByVal StrDtlTbl As String, ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal BlnUnqKey As Boolean, ByVal StrCols() As String)
            MyBase.New(StrDtlTbl, StrKeyCol, StrAmtCol, BlnUnqKey, StrCols)
        End Sub

        ''' <summary>
        ''' As DAL_NachUpload's, for the batch of the file name given (the business date as its value
        ''' date; the header keeps no purpose).
        ''' </summary>
        Public Overrides Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrBusnsDt As String, ByVal StrFileName As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrTotDrAmt As String, ByVal StrMode As String) As String()
            Return FnPostPending(StrUnqId, StrFileName, StrUsrId, StrDt, Nothing, StrBusnsDt, StrFileName, StrTotRows, StrTotAmt, StrMode, StrTotDrAmt)
        End Function
    End Class
End Namespace
