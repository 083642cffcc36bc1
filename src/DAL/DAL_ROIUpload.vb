Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the rates of interest upload (rows: RowNumber, Consumercode, IntRate), and the
    ''' flow of the upload screens that inherit it (refinance, take-over, reconciliation, and through
    ''' DAL_ServiceTax the service tax, TDS and sweep uploads). How the rows travel:
    ''' <list type="number">
    ''' <item>The request holds one SAM_tPurpose row (Purpose, DPurpose, Valuedt, Totrows, Totamt,
    ''' TotDrAmt) and the uploaded rows as table SAM_tBrMst of the screen XML (a name of the screen XML
    ''' only: the branch table of that name is not touched).</item>
    ''' <item>View (BTNBtnView): FnBRS_schkValueDate checks the value date against the bank's business
    ''' date by the screen's rule; FnValidationchk answers "-1", or "0" and the bad rows (all their
    ''' columns, as text, in upload order) that the handler writes to the file it is given.</item>
    ''' <item>Upload (BTNBtnUpload): the handler keeps the whole screen XML in SAM_tUnAuth under the
    ''' batch's key, "Purpose|DPurpose" here.</item>
    ''' <item>Approval (A): after FnApprove, FnInsertHdrDetl posts the pending copy found by that key in
    ''' the same transaction: one statement writes the header (SAM_tUpldBatch, the maker from the
    ''' pending copy, the approver from the request) and the copy's rows go to the screen's detail
    ''' table. "-1" and the number of rows; "0" when there is no row or a value cannot be read as its
    ''' column's type (the handler rolls back). The handler then deletes the pending copy.</item>
    ''' <item>Rejection (R): FnReject has dropped the pending copy; FnInsertHdrDetl posts nothing.</item>
    ''' </list>
    ''' </summary>
    Public Class DAL_ROIUpload
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private ReadOnly StrType, StrDtlTbl, StrKeyCol, StrAmtCol, StrBadSql, StrValueDtSql As String
        Private ReadOnly StrCols() As String

        Public Sub New()
            Me.New("ROI", "SAM_tROIUpldDtl", {"RowNumber text", "Consumercode text", "IntRate numeric"}, "Consumercode", "",
                   "CASE WHEN ""IntRate"" ~ '^[0-9]{1,3}(\.[0-9]+)?$' THEN ""IntRate""::numeric > 100 ELSE true END", """BussDt""::date <= $1::date")
        End Sub

        ''' <summary>
        ''' An upload screen: its type in SAM_tUpldBatch; its detail table; the rows' columns, each with
        ''' the type it is posted as, in the detail table's order after BatchId; the key column (a bad
        ''' row has it empty or shares it with another row); the amount column ("" for none; a bad row's
        ''' is not a number above zero); the screen's further check of a bad row (SQL on the columns as
        ''' text, "" for none); and its rule for the value date (SQL on $1, the date, and "BussDt").
        ''' </summary>
        Protected Sub New(ByVal StrType As String, ByVal StrDtlTbl As String, ByVal StrCols() As String, ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal StrBadSql As String, ByVal StrValueDtSql As String)
            Me.StrType = StrType
            Me.StrDtlTbl = StrDtlTbl
            Me.StrCols = StrCols
            Me.StrKeyCol = StrKeyCol
            Me.StrAmtCol = StrAmtCol
            Me.StrBadSql = StrBadSql
            Me.StrValueDtSql = StrValueDtSql
        End Sub

        ''' <summary>"-1" when the value date is a date that the screen's rule takes (for the rates: on or after the business date, when they take effect), else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal StrUnqId As String, ByVal StrValueDt As String) As String()
            Dim DtValue As Date
            If Not Date.TryParse(StrValueDt & "", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, DtValue) Then Return {"0", ""}
            Return {If(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BussDt"" FROM ""SAM_tBanksysInit"" WHERE " & StrValueDtSql, DtValue).Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' "-1" when every uploaded row is good, else "0" and the bad rows: an empty or repeated key,
        ''' an amount that is not a number above zero, or a row the screen's own check refuses (for the
        ''' rates: a rate that is not a number from 0 to 100).
        ''' </summary>
        Public Overridable Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim StrNames() As String = StrCols.Select(Function(StrCol) """" & StrCol.Split(" "c)(0) & """").ToArray
            Dim StrAmt As String = If(StrAmtCol = "", "", " OR CASE WHEN """ & StrAmtCol & """ ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN """ & StrAmtCol & """::numeric = 0 ELSE true END")
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT " & String.Join(", ", StrNames) & " FROM (SELECT r.*, count(*) OVER (PARTITION BY """ & StrKeyCol & """) AS ""KeyCnt"" FROM XMLTABLE('/*/SAM_tBrMst' PASSING CAST($1 AS xml) COLUMNS ""RowOrd"" FOR ORDINALITY, " &
                                                     String.Join(", ", StrNames.Select(Function(StrName) StrName & " text PATH '" & StrName.Trim(""""c) & "' DEFAULT ''")) & ") r) r WHERE ""KeyCnt"" > 1 OR trim(""" & StrKeyCol & """) = ''" & StrAmt & If(StrBadSql = "", "", " OR " & StrBadSql) & " ORDER BY ""RowOrd""", StrXml)
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"A" posts the pending batch of "Purpose|DPurpose" with its header, "R" posts nothing; see the class.</summary>
        Public Overridable Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            Return FnPostBatch(StrUnqId, StrPurpose & "|" & StrDPurpose, StrPurpose, StrDPurpose, StrValueDt, StrTotRows, StrTotAmt, Nothing, StrUsrId, StrDtTime, StrMode)
        End Function

        ''' <summary>The posting of FnInsertHdrDetl, for the pending batch kept under StrKey.</summary>
        Protected Function FnPostBatch(ByVal StrUnqId As String, ByVal StrKey As String, ByVal StrPurpose As String, ByVal StrDPurpose As String, ByVal StrValueDt As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrTotDrAmt As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Dim StrColDefs As String = String.Join(", ", StrCols.Select(Function(StrCol) """" & StrCol.Replace(" ", """ ") & " PATH '" & StrCol.Split(" "c)(0) & "'"))
            Try
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "WITH u AS (SELECT ""ScreenXml""::xml AS x, ""CrtdBy"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $2 ORDER BY ""PKID"" LIMIT 1), " &
                    "h AS (INSERT INTO ""SAM_tUpldBatch"" (""UpldType"", ""Purpose"", ""DPurpose"", ""Valuedt"", ""Totrows"", ""Totamt"", ""TotDrAmt"", ""CrtdBy"", ""ApprvdBy"", ""ApprvdDt"") SELECT $1, $3, $4, $5, $6, $7, $8, ""CrtdBy"", $9, $10 FROM u RETURNING ""BatchId"") " &
                    "INSERT INTO """ & StrDtlTbl & """ SELECT h.""BatchId"", r.* FROM h, u, XMLTABLE('/*/SAM_tBrMst' PASSING u.x COLUMNS " & StrColDefs & ") r",
                                                                   StrType, StrKey, StrPurpose, StrDPurpose, StrValueDt, StrTotRows, StrTotAmt, StrTotDrAmt, StrUsrId, StrDtTime)
                Return {If(IntRows > 0, "-1", "0"), CStr(IntRows)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
