Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the rates of interest upload (rows: RowNumber, Consumercode, IntRate), and of
    ''' the upload screens that inherit it (refinance, take-over, reconciliation, and through
    ''' DAL_ServiceTax the service tax, TDS and sweep uploads). The flow (value date by the screen's
    ''' rule, approval posting to SAM_tUpldHdr and the screen's table, rejection) is DAL_BRSUpload's;
    ''' the rows' RowNumber there is the row's place in the batch. These screens' View check is their
    ''' own: FnValidationchk answers "-1", or "0" and the bad rows with all their columns, as text, in
    ''' upload order, which the handler writes to the file it is given.
    ''' </summary>
    Public Class DAL_ROIUpload
        Inherits DAL_BRSUpload
        Private ReadOnly StrKeyCol, StrAmtCol, StrBadSql As String
        Private ReadOnly StrCols() As String

        Public Sub New()
            Me.New("SAM_tROIUpldDtl", {"RowNumber text", "Consumercode text", "IntRate numeric"}, "Consumercode", "",
                   "CASE WHEN ""IntRate"" ~ '^[0-9]{1,3}(\.[0-9]+)?$' THEN ""IntRate""::numeric > 100 ELSE true END", """BussDt""::date <= $1::date")
        End Sub

        ''' <summary>
        ''' An upload screen: its detail table; the rows' columns, each with the type it is posted as
        ''' (RowNumber is the row's place); the key column (a bad row has it empty or shares it with
        ''' another row); the amount column ("" for none; a bad row's is not a number above zero); the
        ''' screen's further check of a bad row (SQL on the columns as text, "" for none); and its rule
        ''' for the value date (SQL on $1, the date, and "BussDt"; "" for DAL_BRSUpload's).
        ''' </summary>
        Protected Sub New(ByVal StrDtlTbl As String, ByVal StrCols() As String, ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal StrBadSql As String, ByVal StrValueDtSql As String)
            MyBase.New(StrDtlTbl, StrKeyCol, StrAmtCol, StrCols.Where(Function(StrCol) Not StrCol.StartsWith("RowNumber ")).ToArray, True, False, "", StrValueDtSql)
            Me.StrCols = StrCols
            Me.StrKeyCol = StrKeyCol
            Me.StrAmtCol = StrAmtCol
            Me.StrBadSql = StrBadSql
        End Sub

        ''' <summary>
        ''' "-1" when every uploaded row is good, else "0" and the bad rows: an empty or repeated key,
        ''' an amount that is not a number above zero, or a row the screen's own check refuses (for the
        ''' rates: a rate that is not a number from 0 to 100).
        ''' </summary>
        Public Overrides Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim StrNames() As String = StrCols.Select(Function(StrCol) """" & StrCol.Split(" "c)(0) & """").ToArray
            Dim StrAmt As String = If(StrAmtCol = "", "", " OR CASE WHEN """ & StrAmtCol & """ ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN """ & StrAmtCol & """::numeric = 0 ELSE true END")
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT " & String.Join(", ", StrNames) & " FROM (SELECT r.*, count(*) OVER (PARTITION BY """ & StrKeyCol & """) AS ""KeyCnt"" FROM XMLTABLE('/*/" & StrRowTbl & "' PASSING CAST($1 AS xml) COLUMNS ""RowOrd"" FOR ORDINALITY, " &
                                                     String.Join(", ", StrNames.Select(Function(StrName) StrName & " text PATH '" & StrName.Trim(""""c) & "' DEFAULT ''")) & ") r) r WHERE ""KeyCnt"" > 1 OR trim(""" & StrKeyCol & """) = ''" & StrAmt & If(StrBadSql = "", "", " OR " & StrBadSql) & " ORDER BY ""RowOrd""", StrXml)
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
