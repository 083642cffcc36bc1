Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the NACH mandate upload screen (rows: Umrn, Acctid, Amount, DueDt), and the flow
    ''' of issue 12's upload screens that inherit it (OM_FAUpload, OM_FutureMarkingUpld, OM_HighEdu,
    ''' OM_LSWant, OM_Micrupload, OM_NHBClaim). How the rows travel:
    ''' <list type="number">
    ''' <item>The request holds one SAM_tPurpose row (Purpose, Valuedt, Totrows, Totamt, DPurpose: the
    ''' file name) and the uploaded rows as rows of table SAM_tBrMst of the screen XML (a name of the
    ''' screen XML only: the branch table of that name is not touched).</item>
    ''' <item>View (BTNBtnView): FnBRS_schkValueDate checks the value date against the bank's business
    ''' date; FnValidationchk answers "-1", or "0" and the bad rows (the screen's key column and
    ''' RowNumber, both text) that the handler writes to the file it is given.</item>
    ''' <item>Upload (BTNBtnUpload): the handler stores the whole screen XML, rows and all, in SAM_tUnAuth
    ''' under its TblVal, "Purpose|DPurpose" (OM_HighEdu and OM_Micrupload: DPurpose alone).</item>
    ''' <item>Approval (A): after FnApprove, FnInsertHdrDetl reads that pending copy again by TblVal in
    ''' the same transaction, writes one header (SAM_tUpldHdr: the maker from the pending copy, the
    ''' approver from the request) and the copy's rows to the screen's own table (BatchNo, RowNumber
    ''' and the screen's columns): "-1" and the number of rows, or "0" when there is no pending copy
    ''' or it has no rows (the handler rolls back). The handler then deletes the pending copy.</item>
    ''' <item>Rejection (R): FnReject has dropped the pending copy; FnInsertHdrDetl posts nothing and answers "-1".</item>
    ''' <item>Fetch U: the handler reads the pending copy by its PKID (no SQL here).</item>
    ''' </list>
    ''' </summary>
    Public Class DAL_NachUpload
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private Const StrRowTbl As String = "SAM_tBrMst"
        Private ReadOnly StrDtlTbl, StrKeyCol, StrAmtCol As String
        Private ReadOnly BlnUnqKey As Boolean
        Private ReadOnly StrCols() As String

        Public Sub New()
            Me.New("SAM_tNachUpldDtl", "Umrn", "Amount", True, {"Umrn", "Acctid", "Amount", "DueDt"})
        End Sub

        ''' <summary>
        ''' An upload screen's tables: the table approval posts the rows to, the key column its View
        ''' reports (never empty; with BlnUnqKey also once in a batch and not yet posted), the amount
        ''' column ("" for none; a number above zero) and the columns posted.
        ''' </summary>
        Protected Sub New(ByVal StrDtlTbl As String, ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal BlnUnqKey As Boolean, ByVal StrCols() As String)
            Me.StrDtlTbl = StrDtlTbl
            Me.StrKeyCol = StrKeyCol
            Me.StrAmtCol = StrAmtCol
            Me.BlnUnqKey = BlnUnqKey
            Me.StrCols = StrCols
        End Sub

        ''' <summary>"-1" when the value date is a date not after the bank's business date, else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal StrUnqId As String, ByVal StrValueDt As String) As String()
            Dim DtValue As Date
            If Not Date.TryParse(StrValueDt & "", DtValue) Then Return {"0", ""}
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BnkName"" FROM ""SAM_tBanksysInit"" WHERE ""BussDt""::date >= $1::date", DtValue)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The rows' check: "-1", or "0" and the bad rows as table "Table" (the key column and
        ''' RowNumber, counted from 1): an empty key, an amount that is not a number above zero, and
        ''' where the key is unique a key repeated in the batch or already posted.
        ''' </summary>
        Public Overridable Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return FnRtnBadRows(FnBadRows(StrXml, StrUnqId))
        End Function

        ''' <summary>The bad rows of FnValidationchk, as a table.</summary>
        Protected Function FnBadRows(ByVal StrXml As String, ByVal StrUnqId As String) As DataTable
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim dtBad As New DataTable("Table")
            dtBad.Columns.Add(StrKeyCol)
            dtBad.Columns.Add("RowNumber")
            If Not ds.Tables.Contains(StrRowTbl) Then Return dtBad
            Dim LstSeen As New HashSet(Of String)
            If BlnUnqKey Then LstSeen.UnionWith(objtxn.FuncExecuteDS(StrUnqId, "SELECT """ & StrKeyCol & """ FROM """ & StrDtlTbl & """").Tables(0).Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr(0))))
            Dim IntRow As Integer = 0
            For Each dr As DataRow In ds.Tables(StrRowTbl).Rows
                IntRow += 1
                Dim StrKey As String = Trim(If(ds.Tables(StrRowTbl).Columns.Contains(StrKeyCol), dr(StrKeyCol) & "", ""))
                Dim DecAmt As Decimal = 1
                If StrAmtCol <> "" AndAlso Not (ds.Tables(StrRowTbl).Columns.Contains(StrAmtCol) AndAlso Decimal.TryParse(dr(StrAmtCol) & "", DecAmt)) Then DecAmt = 0
                If (BlnUnqKey And Not LstSeen.Add(StrKey)) Or StrKey = "" Or DecAmt <= 0 Then dtBad.Rows.Add(StrKey, CStr(IntRow))
            Next
            Return dtBad
        End Function

        ''' <summary>"-1" when the table has no rows, else "0" and the table as XML.</summary>
        Protected Function FnRtnBadRows(ByVal dtBad As DataTable) As String()
            If dtBad.Rows.Count = 0 Then Return {"-1", ""}
            Dim dsBad As New DataSet
            dsBad.Tables.Add(dtBad)
            Return {"0", objTDll.FnDSToXML(dsBad)}
        End Function

        ''' <summary>
        ''' "A" posts the pending batch of Purpose|FileName (header and rows), "R" posts nothing; see the
        ''' class. Element 1 of a posting is the number of rows posted.
        ''' </summary>
        Public Overridable Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrFileName As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            Return FnPostPending(StrUnqId, StrPurpose & "|" & StrFileName, StrUsrId, StrDt, StrPurpose, StrValueDt, StrFileName, StrTotRows, StrTotAmt, StrMode)
        End Function

        ''' <summary>The posting of FnInsertHdrDetl, for the pending batch kept under StrTblVal.</summary>
        Protected Function FnPostPending(ByVal StrUnqId As String, ByVal StrTblVal As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrPurpose As String, ByVal StrValueDt As String, ByVal StrFileName As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Dim dsUna As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""MnuId"", ""ScreenXml"", ""CrtdBy"", ""CrtdDt"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1 ORDER BY ""PKID"" LIMIT 1", StrTblVal)
            If dsUna.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Dim drUna As DataRow = dsUna.Tables(0).Rows(0)
            Dim dsRows As DataSet = objTDll.FnXMLToDS(drUna("ScreenXml"))
            If Not dsRows.Tables.Contains(StrRowTbl) OrElse dsRows.Tables(StrRowTbl).Rows.Count = 0 Then Return {"0", ""}
            Dim ObjBatch As Object = objtxn.FuncExecuteDS(StrUnqId, "INSERT INTO ""SAM_tUpldHdr"" (""MnuId"", ""Purpose"", ""ValueDt"", ""FileName"", ""TotRows"", ""TotAmt"", ""CrtdBy"", ""CrtdDt"", ""ApprvdBy"", ""ApprvdDt"") VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10) RETURNING ""BatchNo""",
                                                     drUna("MnuId"), StrPurpose, StrValueDt, StrFileName, StrTotRows, StrTotAmt, drUna("CrtdBy"), drUna("CrtdDt"), StrUsrId, StrDt).Tables(0).Rows(0)(0)
            Dim StrSql As String = "INSERT INTO """ & StrDtlTbl & """ (""BatchNo"", ""RowNumber"", """ & String.Join(""", """, StrCols) & """) VALUES ($1, $2, " & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 3))) & ")"
            Dim IntRow As Integer = 0
            For Each dr As DataRow In dsRows.Tables(StrRowTbl).Rows
                IntRow += 1
                Dim LstValues As New List(Of Object) From {ObjBatch, IntRow}
                LstValues.AddRange(StrCols.Select(Function(StrCol) If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)))
                objtxn.FuncExecuteNonQuery(StrUnqId, StrSql, LstValues.ToArray)
            Next
            Return {"-1", CStr(IntRow)}
        End Function

        ''' <summary>The number of batches already posted to the screen's table from the file of that name.</summary>
        Public Function FnFilepathValidation(ByVal StrUnqId As String, ByVal StrFilePath As String) As String()
            Dim ds As DataSet = FnExecuteOwnDS(StrUnqId, "SELECT count(*) FROM ""SAM_tUpldHdr"" h WHERE h.""FileName"" = $1 AND EXISTS (SELECT 1 FROM """ & StrDtlTbl & """ d WHERE d.""BatchNo"" = h.""BatchNo"")", StrFilePath)
            Return {CStr(ds.Tables(0).Rows(0)(0)), ""}
        End Function

        ''' <summary>
        ''' Runs a query on the key's connection; a key with no open connection (a handler that asks
        ''' for these calls before any other sets no key) gets one for this query alone.
        ''' </summary>
        Protected Function FnExecuteOwnDS(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As DataSet
            Dim BlnOwn As Boolean = objtxn.FuncCreateConnection(StrUnqId, objBConfg.GetCnStr)
            Try
                Return objtxn.FuncExecuteDS(StrUnqId, StrSql, ObjValues)
            Finally
                If BlnOwn Then objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function
    End Class
End Namespace
