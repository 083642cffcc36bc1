Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the bank statement upload screen (rows: REF_CHQ_NO, TxnDt, Narration, DrCr,
    ''' Amount), and the flow of every upload screen, which inherits it (directly, through
    ''' DAL_NachUpload or through DAL_ROIUpload). How the rows travel:
    ''' <list type="number">
    ''' <item>The request holds one SAM_tPurpose row (Purpose, Valuedt, Totrows, Totamt, DPurpose: the
    ''' file name) and the uploaded rows as rows of the table StrRowTbl of the screen XML (here
    ''' SAM_tBrMst, a name of the screen XML only: the branch table of that name is not touched).</item>
    ''' <item>View (BTNBtnView): FnBRS_schkValueDate checks the value date against the bank's business
    ''' date by the screen's rule; FnValidationchk answers "-1", or "0" and the bad rows (the screen's
    ''' key column and RowNumber, both text) that the handler writes to the file it is given.</item>
    ''' <item>Upload (BTNBtnUpload): the handler stores the whole screen XML, rows and all, in SAM_tUnAuth
    ''' under TblVal "Purpose|DPurpose" (no SQL here).</item>
    ''' <item>Approval (A): after FnApprove, FnInsertHdrDetl reads that pending copy again by TblVal in
    ''' the same transaction, writes one header (SAM_tUpldHdr, the maker from the pending copy, the
    ''' approver from the request) and the copy's rows to StrDtlTbl (BatchNo, RowNumber and the
    ''' screen's columns), and answers "-1" with the number of rows (message P023); "0" when no
    ''' pending copy, no rows, or a value that cannot be read as its column's type (the handler
    ''' rolls back). The handler then deletes the pending copy. The copy read is the one FnApprove
    ''' locked in that transaction: the approving menu's, where two menus keep a batch by one TblVal.</item>
    ''' <item>Rejection (R): FnReject has dropped the pending copy; FnInsertHdrDetl answers "-1" so that
    ''' the handler commits.</item>
    ''' <item>Fetch U: the handler reads the pending copy by its PKID (no SQL here).</item>
    ''' </list>
    ''' The Purpose names the upload (list BSOPR), so "Purpose|DPurpose" finds one screen's batch. An
    ''' upload screen's DAL inherits this class and names its tables and checks in the protected
    ''' constructor. After an approval that does not post (FnApprove "2" to "5") the handler keeps
    ''' the approval that "2" records and closes its key.
    ''' </summary>
    Public Class DAL_BRSUpload
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected Const StrRowTbl As String = "SAM_tBrMst"
        Protected ReadOnly StrDtlTbl As String
        Private ReadOnly StrKeyCol, StrAmtCol, StrKnownSql, StrValueDtSql As String
        Private ReadOnly StrCols(), StrCasts() As String
        Private ReadOnly BlnUnqKey, BlnOnce As Boolean

        Public Sub New()
            Me.New("SAM_tBRSUpldDtl", "REF_CHQ_NO", "Amount", {"REF_CHQ_NO", "TxnDt", "Narration", "DrCr", "Amount numeric"}, True, True)
        End Sub

        ''' <summary>
        ''' An upload screen's tables: the table approval posts the rows to; the key column its View
        ''' reports (never empty; with BlnUnqKey once in a batch; with BlnOnce not yet posted either;
        ''' with StrKnownSql one of the values that query answers); the amount column ("" for none; a
        ''' number above zero); the columns posted, each with the type it is posted as where that is
        ''' not text ("Amount numeric"); and the rule of the value date (SQL on $1, the date, and
        ''' "BussDt"; "" for not after the business date).
        ''' </summary>
        Protected Sub New(ByVal StrDtlTbl As String, ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal StrCols() As String, ByVal BlnUnqKey As Boolean, ByVal BlnOnce As Boolean,
                          Optional ByVal StrKnownSql As String = "", Optional ByVal StrValueDtSql As String = "")
            Me.StrDtlTbl = StrDtlTbl
            Me.StrKeyCol = StrKeyCol
            Me.StrAmtCol = StrAmtCol
            Me.StrCols = StrCols.Select(Function(StrCol) StrCol.Split(" "c)(0)).ToArray
            Me.StrCasts = StrCols.Select(Function(StrCol) If(StrCol.Contains(" "), "::" & StrCol.Split(" "c)(1), "")).ToArray
            Me.BlnUnqKey = BlnUnqKey
            Me.BlnOnce = BlnOnce
            Me.StrKnownSql = StrKnownSql
            Me.StrValueDtSql = If(StrValueDtSql = "", """BussDt""::date >= $1::date", StrValueDtSql)
        End Sub

        ''' <summary>The uploaded rows of a screen XML, with the key and every posted column (an empty table when it has none).</summary>
        Protected Function FnRows(ByVal StrXml As String) As DataTable
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim dt As DataTable = If(ds.Tables.Contains(StrRowTbl), ds.Tables(StrRowTbl), New DataTable(StrRowTbl))
            For Each StrCol As String In StrCols.Append(StrKeyCol).Distinct.Where(Function(StrC) Not dt.Columns.Contains(StrC))
                dt.Columns.Add(StrCol)
            Next
            Return dt
        End Function

        ''' <summary>The values of the first column of a query's rows.</summary>
        Protected Function FnKeys(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As HashSet(Of String)
            Return New HashSet(Of String)(objtxn.FuncExecuteDS(StrUnqId, StrSql, ObjValues).Tables(0).Rows.Cast(Of DataRow).Select(Function(dr) Convert.ToString(dr(0))))
        End Function

        ''' <summary>"-1" when the value date is a date that the screen's rule takes, else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal StrUnqId As String, ByVal StrValueDt As String) As String()
            Dim DtValue As Date
            If Not Date.TryParse(StrValueDt & "", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, DtValue) Then Return {"0", ""}
            Return {If(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BussDt"" FROM ""SAM_tBanksysInit"" WHERE " & StrValueDtSql, DtValue).Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The rows' check: "-1", or "0" and the bad rows as table "Table" (the key column and
        ''' RowNumber, counted from 1): the key's checks of the constructor, an amount that is not a
        ''' number above zero, and the screen's own (FnMoreBadRows).
        ''' </summary>
        Public Overridable Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return FnRtnBadRows(FnBadRows(StrXml, StrUnqId))
        End Function

        ''' <summary>The bad rows of FnValidationchk, as a table.</summary>
        Protected Function FnBadRows(ByVal StrXml As String, ByVal StrUnqId As String) As DataTable
            Dim dtBad As New DataTable("Table")
            dtBad.Columns.Add(StrKeyCol)
            dtBad.Columns.Add("RowNumber")
            Dim LstSeen As HashSet(Of String) = If(BlnOnce, FnKeys(StrUnqId, "SELECT """ & StrKeyCol & """ FROM """ & StrDtlTbl & """"), New HashSet(Of String))
            Dim LstKnown As HashSet(Of String) = If(StrKnownSql = "", Nothing, FnKeys(StrUnqId, StrKnownSql))
            Dim IntRow As Integer = 0
            For Each dr As DataRow In FnRows(StrXml).Rows
                IntRow += 1
                Dim StrKey As String = Trim(dr(StrKeyCol) & "")
                Dim DecAmt As Decimal = 1
                If StrAmtCol <> "" AndAlso Not Decimal.TryParse(dr(StrAmtCol) & "", DecAmt) Then DecAmt = 0
                If (BlnUnqKey AndAlso Not LstSeen.Add(StrKey)) Or StrKey = "" Or DecAmt <= 0 OrElse (LstKnown IsNot Nothing AndAlso Not LstKnown.Contains(StrKey)) Then dtBad.Rows.Add(StrKey, CStr(IntRow))
            Next
            FnMoreBadRows(StrXml, StrUnqId, dtBad)
            Return dtBad
        End Function

        ''' <summary>"-1" when the table has no rows, else "0" and the table as XML.</summary>
        Protected Function FnRtnBadRows(ByVal dtBad As DataTable) As String()
            If dtBad.Rows.Count = 0 Then Return {"-1", ""}
            Dim dsBad As New DataSet
            dsBad.Tables.Add(dtBad)
            Return {"0", objTDll.FnDSToXML(dsBad)}
        End Function

        ''' <summary>A screen's own bad rows beyond those of FnValidationchk; this screen has none.</summary>
        Protected Overridable Sub FnMoreBadRows(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dtBad As DataTable)
        End Sub

        ''' <summary>
        ''' "A" posts the pending batch of Purpose|FileName (header and rows), "R" has nothing to do; see the
        ''' class. Element 1 of a posting is the number of rows posted.
        ''' </summary>
        Public Overridable Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrFileName As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            Return FnPostPending(StrUnqId, StrPurpose & "|" & StrFileName, StrUsrId, StrDt, StrPurpose, StrValueDt, StrFileName, StrTotRows, StrTotAmt, StrMode)
        End Function

        ''' <summary>The posting of FnInsertHdrDetl, for the pending batch kept under StrTblVal that FnApprove has locked in this transaction.</summary>
        Protected Function FnPostPending(ByVal StrUnqId As String, ByVal StrTblVal As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrFileName As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String, Optional ByVal StrTotDrAmt As String = Nothing) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Dim dsUna As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""MnuId"", ""ScreenXml"", ""CrtdBy"", ""CrtdDt"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1 AND xmax = pg_current_xact_id()::xid ORDER BY ""PKID"" LIMIT 1", StrTblVal)
            If dsUna.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Dim drUna As DataRow = dsUna.Tables(0).Rows(0)
            Dim dtRows As DataTable = FnRows(drUna("ScreenXml"))
            If dtRows.Rows.Count = 0 Then Return {"0", ""}
            Try
                Dim ObjBatch As Object = objtxn.FuncExecuteDS(StrUnqId, "INSERT INTO ""SAM_tUpldHdr"" (""MnuId"", ""Purpose"", ""ValueDt"", ""FileName"", ""TotRows"", ""TotAmt"", ""TotDrAmt"", ""CrtdBy"", ""CrtdDt"", ""ApprvdBy"", ""ApprvdDt"") VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11) RETURNING ""BatchNo""",
                                                         drUna("MnuId"), StrPurpose, StrValueDt, StrFileName, StrTotRows, StrTotAmt, StrTotDrAmt, drUna("CrtdBy"), drUna("CrtdDt"), StrUsrId, StrDt).Tables(0).Rows(0)(0)
                Dim StrSql As String = "INSERT INTO """ & StrDtlTbl & """ (""BatchNo"", ""RowNumber"", """ & String.Join(""", """, StrCols) & """) VALUES ($1, $2, " & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 3) & StrCasts(IntI))) & ")"
                Dim IntRow As Integer = 0
                For Each dr As DataRow In dtRows.Rows
                    IntRow += 1
                    Dim LstValues As New List(Of Object) From {ObjBatch, IntRow}
                    LstValues.AddRange(StrCols.Select(Function(StrCol) dr(StrCol)))
                    objtxn.FuncExecuteNonQuery(StrUnqId, StrSql, LstValues.ToArray)
                Next
                Return {"-1", CStr(IntRow)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
