Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the reconciliation upload: the entries of a bank statement, rows TransactionDt
    ''' (yyyy-mm-dd), BrID (a branch of SAM_tBrMst), RefNo (the key), DrCr (D or C) and Amount, posted
    ''' to SAM_tReconUpldDtl; the value date (the statement's) lies in the 90 days up to the business
    ''' date. The flow is DAL_ROIUpload's; the handler keeps the pending statement through
    ''' FnInsertBankrecon.
    ''' </summary>
    Public Class DAL_ReconUpload_Add
        Inherits DAL_ROIUpload
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        Public Sub New()
            MyBase.New("SAM_tReconUpldDtl", {"TransactionDt date", "BrID text", "RefNo text", "DrCr text", "Amount numeric"}, "RefNo", "Amount",
                       """TransactionDt"" !~ '^[0-9]{4}-[0-9]{2}-[0-9]{2}$' OR ""DrCr"" NOT IN ('D', 'C') OR NOT EXISTS (SELECT 1 FROM ""SAM_tBrMst"" b WHERE b.""BrId"" = r.""BrID"")",
                       "$1::date BETWEEN ""BussDt""::date - 90 AND ""BussDt""::date")
        End Sub

        ''' <summary>
        ''' Keeps the statement's screen XML as the pending batch of the menu and key given: replaces the
        ''' pending one (its approvals start again) or stores a new one. "-1" and the pending PKID or "".
        ''' </summary>
        Public Function FnInsertBankrecon(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, ByVal StrExtVal As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrScreenXml As String) As String()
            If objuna.FnFetchFrmUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId)(0) = "-1" Then Return objuna.FnUpdateUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId, StrExtVal, StrScreenXml, StrUsrId, StrDtTime)
            Return objuna.FnInsertUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId, StrExtVal, StrUsrId, StrDtTime, StrScreenXml)
        End Function
    End Class
End Namespace
