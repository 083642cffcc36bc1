Imports TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Data access of the NACH reversal screen: the NACH claims presented on accounts (NACH_tClaim,
''' Status P presented, R reversed), found by the screen's criteria (table SAM_tClaim: Brid,
''' Fromdate, Todate, Txntype, TotNoPrint, PRDID, AcctID), and their reversal. Lists of claims
''' answer in element 2 as rows NACH_tClaim under NewDataSet, in attribute form.
''' </summary>
Public Class DAL_NACHReversal
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const StrSelect As String = "SELECT ""ClaimID"", ""BrID"", ""PrdID"", ""AcctID"", ""TxnType"", ""ClaimDt"", ""Amt"", ""Status"", ""RevBy"", ""RevDt"", ""RevRsn"" FROM ""NACH_tClaim"" WHERE "

    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' The presented claims of the branch from the from date to the to date, of the transaction
    ''' type, product and account where given, at most TotNoPrint of them where it is a number.
    ''' </summary>
    Public Function FnFetchNACHRecords(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrFromDt As String, ByVal StrToDt As String, ByVal StrTxnType As String, ByVal StrNoPrint As String, ByVal StrPrdId As String, ByVal StrAcctId As String) As String()
        Dim IntNoPrint As Integer
        Return FnClaims(StrUnqId, """BrID"" = $1 AND ""ClaimDt"" BETWEEN $2::date AND $3::date AND $4 IN ('', ""TxnType"") AND $5 IN ('', ""PrdID"") AND $6 IN ('', ""AcctID"") AND ""Status"" = 'P' ORDER BY ""ClaimID"" LIMIT $7",
                        StrBrId, StrFromDt, StrToDt, StrTxnType & "", StrPrdId & "", StrAcctId & "", If(Integer.TryParse(StrNoPrint, IntNoPrint), CType(IntNoPrint, Object), Nothing))
    End Function

    ''' <summary>The claims of the criteria's account (branch, product and account) still standing: "-1" and the list, or "0".</summary>
    Public Function FnFetchClaimDetl(ByVal StrUnqId As String, ByVal StrXml As String) As String()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables("SAM_tClaim").Rows(0)
        Return FnClaims(StrUnqId, """BrID"" = $1 AND ""PrdID"" = $2 AND ""AcctID"" = $3 AND ""Status"" = 'P' ORDER BY ""ClaimID""", dr("Brid") & "", dr("PRDID") & "", dr("AcctID") & "")
    End Function

    ''' <summary>The claims of the criteria's branch reversed from the from date to the to date: "-1" and the list, or "0".</summary>
    Public Function FnFetchClaimDetl_new(ByVal StrUnqId As String, ByVal StrXml As String) As String()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables("SAM_tClaim").Rows(0)
        Return FnClaims(StrUnqId, """BrID"" = $1 AND ""ClaimDt"" BETWEEN $2::date AND $3::date AND ""Status"" = 'R' ORDER BY ""ClaimID""", dr("Brid") & "", dr("Fromdate") & "", dr("Todate") & "")
    End Function

    ''' <summary>
    ''' Reverses the presented claims of the NACH_tClaim rows marked Select Y in the screen XML
    ''' (inside a ROOTNODE element), with their reason. Element 2 tells how many were reversed:
    ''' "-1", or "0" when none was.
    ''' </summary>
    Public Function FnSaveReversal(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrRevBy As String, ByVal StrRevDt As String) As String()
        Dim objDoc As New Xml.XmlDocument
        objDoc.LoadXml(StrXml)
        Dim ds As DataSet = objTDll.FnXMLToDS(objDoc.DocumentElement.FirstChild.OuterXml)
        Dim IntRows As Integer = 0
        If ds.Tables.Contains("NACH_tClaim") Then
            For Each dr As DataRow In ds.Tables("NACH_tClaim").Select("Select = 'Y'")
                IntRows += objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""NACH_tClaim"" SET ""Status"" = 'R', ""RevBy"" = $2, ""RevDt"" = $3, ""RevRsn"" = $4 WHERE ""ClaimID""::text = $1 AND ""Status"" = 'P'", dr("ClaimID") & "", StrRevBy, StrRevDt, dr("RevRsn") & "")
            Next
        End If
        Return {If(IntRows > 0, "-1", "0"), "", IntRows & " NACH claim(s) reversed"}
    End Function

    ''' <summary>
    ''' Undoes the reversals of the branch of the key ("operator branch|branch") when StrDelFlag is
    ''' Y: its reversed claims stand presented again. "-1", or "0" when there were none.
    ''' </summary>
    Public Function FndeleteAst(ByVal StrUnqId As String, ByVal StrScrId As String, ByVal StrMainVal As String, ByVal StrDelFlag As String, ByVal StrErrFlag As String) As String()
        If StrDelFlag <> "Y" Then Return {"0", ""}
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""NACH_tClaim"" SET ""Status"" = 'P', ""RevBy"" = NULL, ""RevDt"" = NULL, ""RevRsn"" = NULL WHERE ""BrID"" = split_part($1, '|', 2) AND ""Status"" = 'R'", StrMainVal)
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    Private Function FnClaims(ByVal StrUnqId As String, ByVal StrWhere As String, ByVal ParamArray ObjValues() As Object) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, StrSelect & StrWhere, ObjValues)
        ds.DataSetName = "NewDataSet"
        ds.Tables(0).TableName = "NACH_tClaim"
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), "", objTDll.FnXMLInAttrFrmt(ds)}
    End Function
End Class
