Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the rates of interest upload. The uploaded rows are table SAM_tBrMst of the
    ''' screen XML (RowNumber, Consumercode, IntRate); a batch waits in SAM_tUnAuth under
    ''' "Purpose|DPurpose" and is posted on approval to SAM_tUpldBatch (type ROI) and SAM_tROIUpldDtl.
    ''' </summary>
    Public Class DAL_ROIUpload
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>"-1" when the value date is a date on or after the business date (new rates take effect from it), else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal StrUnqId As String, ByVal StrValueDt As String) As String()
            Dim DtValue As Date
            If Not Date.TryParse(StrValueDt, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, DtValue) Then Return {"0", ""}
            Return {If(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BussDt"" FROM ""SAM_tBanksysInit"" WHERE ""BussDt""::date <= $1::date", DtValue).Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' "-1" when every uploaded row is good, else "0" and the bad rows (RowNumber, Consumercode):
        ''' a row without a consumer code, or whose rate is not a number from 0 to 100.
        ''' </summary>
        Public Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""RowNumber"", ""Consumercode"" FROM XMLTABLE('/*/SAM_tBrMst' PASSING CAST($1 AS xml) COLUMNS ""RowNumber"" text PATH 'RowNumber' DEFAULT '', ""Consumercode"" text PATH 'Consumercode' DEFAULT '', ""IntRate"" text PATH 'IntRate' DEFAULT '') r " &
                                                     "WHERE ""Consumercode"" = '' OR CASE WHEN ""IntRate"" ~ '^[0-9]{1,3}(\.[0-9]+)?$' THEN ""IntRate""::numeric > 100 ELSE true END", StrXml)
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "A": posts the pending batch of "Purpose|DPurpose" under a new header; "-1" and the number
        ''' of rows posted, or "0" when it has no row or a rate is not a number. "R": "-1", nothing to post (the
        ''' rejection has dropped the pending batch).
        ''' </summary>
        Public Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Try
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tROIUpldDtl"" SELECT b.""BatchId"", r.* FROM ""SAM_fnUpldBatch""('ROI', $1 || '|' || $2, $1, $2, $3, $4, $5, NULL, $6, $7) b, " &
                    "XMLTABLE('/*/SAM_tBrMst' PASSING b.""ScreenXml"" COLUMNS ""RowNumber"" text PATH 'RowNumber', ""Consumercode"" text PATH 'Consumercode', ""IntRate"" numeric PATH 'IntRate') r", StrPurpose, StrDPurpose, StrValueDt, StrTotRows, StrTotAmt, StrUsrId, StrDtTime)
                Return {If(IntRows > 0, "-1", "0"), CStr(IntRows)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
