Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the reconciliation upload: the entries of a bank statement, table SAM_tBrMst of
    ''' the screen XML (TransactionDt, BrID, RefNo, DrCr, Amount). A batch waits in SAM_tUnAuth under
    ''' "Purpose|DPurpose" and is posted on approval to SAM_tUpldBatch (type RECON) and SAM_tReconUpldDtl.
    ''' </summary>
    Public Class DAL_ReconUpload_Add
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        ''' <summary>"-1" when the value date (the statement's date) is a date in the 90 days up to the business date, else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal StrUnqId As String, ByVal StrValueDt As String) As String()
            Dim DtValue As Date
            If Not Date.TryParse(StrValueDt, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, DtValue) Then Return {"0", ""}
            Return {If(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BussDt"" FROM ""SAM_tBanksysInit"" WHERE $1::date BETWEEN ""BussDt""::date - 90 AND ""BussDt""::date", DtValue).Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' "-1" when every statement entry is good, else "0" and the bad entries (TransactionDt, BrID):
        ''' a date not written yyyy-mm-dd, a branch that does not exist, a side other than D or C, or an
        ''' amount that is not above zero.
        ''' </summary>
        Public Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""TransactionDt"", ""BrID"" FROM XMLTABLE('/*/SAM_tBrMst' PASSING CAST($1 AS xml) COLUMNS ""TransactionDt"" text PATH 'TransactionDt' DEFAULT '', ""BrID"" text PATH 'BrID' DEFAULT '', ""DrCr"" text PATH 'DrCr' DEFAULT '', ""Amount"" text PATH 'Amount' DEFAULT '') r " &
                                                     "WHERE ""TransactionDt"" !~ '^[0-9]{4}-[0-9]{2}-[0-9]{2}$' OR ""DrCr"" NOT IN ('D', 'C') OR NOT EXISTS (SELECT 1 FROM ""SAM_tBrMst"" b WHERE b.""BrId"" = r.""BrID"") " &
                                                     "OR CASE WHEN ""Amount"" ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN ""Amount""::numeric = 0 ELSE true END", StrXml)
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' Keeps the statement's screen XML as the pending batch of the menu and key given: replaces the
        ''' pending one (its approvals start again) or stores a new one. "-1" and the pending PKID or "".
        ''' </summary>
        Public Function FnInsertBankrecon(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, ByVal StrExtVal As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrScreenXml As String) As String()
            If objuna.FnFetchFrmUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId)(0) = "-1" Then Return objuna.FnUpdateUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId, StrExtVal, StrScreenXml, StrUsrId, StrDtTime)
            Return objuna.FnInsertUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId, StrExtVal, StrUsrId, StrDtTime, StrScreenXml)
        End Function

        ''' <summary>
        ''' "A": posts the pending statement of "Purpose|DPurpose" under a new header; "-1" and the
        ''' number of entries posted, or "0" when it has no entry or a date or amount cannot be read. "R": "-1", nothing to
        ''' post (the rejection has dropped the pending batch).
        ''' </summary>
        Public Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Try
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tReconUpldDtl"" SELECT b.""BatchId"", r.* FROM ""SAM_fnUpldBatch""('RECON', $1 || '|' || $2, $1, $2, $3, $4, $5, NULL, $6, $7) b, " &
                    "XMLTABLE('/*/SAM_tBrMst' PASSING b.""ScreenXml"" COLUMNS ""TransactionDt"" date PATH 'TransactionDt', ""BrID"" text PATH 'BrID', ""RefNo"" text PATH 'RefNo', ""DrCr"" text PATH 'DrCr', ""Amount"" numeric PATH 'Amount') r", StrPurpose, StrDPurpose, StrValueDt, StrTotRows, StrTotAmt, StrUsrId, StrDtTime)
                Return {If(IntRows > 0, "-1", "0"), CStr(IntRows)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
