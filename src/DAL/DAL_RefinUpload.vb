Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the refinance upload. The uploaded rows are table SAM_tBrMst of the screen XML
    ''' (Pk_Id, AcctId, Amount); a batch waits in SAM_tUnAuth under "Purpose|DPurpose" and is posted
    ''' on approval to SAM_tUpldBatch (type REFIN) and SAM_tRefinUpldDtl.
    ''' </summary>
    Public Class DAL_RefinUpload
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>"-1" when the value date is a date in the month of the business date and not after it (a claim is for the running month), else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal StrUnqId As String, ByVal StrValueDt As String) As String()
            Dim DtValue As Date
            If Not Date.TryParse(StrValueDt, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, DtValue) Then Return {"0", ""}
            Return {If(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BussDt"" FROM ""SAM_tBanksysInit"" WHERE $1::date BETWEEN date_trunc('month', ""BussDt""::date) AND ""BussDt""::date", DtValue).Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' "-1" when every uploaded row is good, else "0" and the bad rows (Pk_Id): a row without an
        ''' ID or account, an ID that stands twice in the upload, or an amount that is not above zero.
        ''' </summary>
        Public Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Pk_Id"" FROM (SELECT r.*, count(*) OVER (PARTITION BY ""Pk_Id"") AS ""IdCnt"" FROM XMLTABLE('/*/SAM_tBrMst' PASSING CAST($1 AS xml) COLUMNS ""Pk_Id"" text PATH 'Pk_Id' DEFAULT '', ""AcctId"" text PATH 'AcctId' DEFAULT '', ""Amount"" text PATH 'Amount' DEFAULT '') r) r " &
                                                     "WHERE ""Pk_Id"" = '' OR ""AcctId"" = '' OR ""IdCnt"" > 1 OR CASE WHEN ""Amount"" ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN ""Amount""::numeric = 0 ELSE true END", StrXml)
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "A": posts the pending batch of "Purpose|DPurpose" under a new header; "-1" and the number
        ''' of rows posted, or "0" when it has no row or an amount is not a number. "R": "-1", nothing to post (the
        ''' rejection has dropped the pending batch).
        ''' </summary>
        Public Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Try
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tRefinUpldDtl"" SELECT b.""BatchId"", r.* FROM ""SAM_fnUpldBatch""('REFIN', $1 || '|' || $2, $1, $2, $3, $4, $5, NULL, $6, $7) b, " &
                    "XMLTABLE('/*/SAM_tBrMst' PASSING b.""ScreenXml"" COLUMNS ""Pk_Id"" text PATH 'Pk_Id', ""AcctId"" text PATH 'AcctId', ""Amount"" numeric PATH 'Amount') r", StrPurpose, StrDPurpose, StrValueDt, StrTotRows, StrTotAmt, StrUsrId, StrDtTime)
                Return {If(IntRows > 0, "-1", "0"), CStr(IntRows)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
