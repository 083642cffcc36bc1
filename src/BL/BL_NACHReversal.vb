Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
''' <summary>Checks of the NACH reversal screen on its claim criteria (table SAM_tClaim).</summary>
Public Class BL_NACHReversal
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage

    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' "-1" when the criteria's branch is known and its from and to dates are dates, the from date
    ''' not after the to date; else "0" and the message block with V002 naming the first that fails.
    ''' </summary>
    Public Function FnRecValdtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
        Dim StrLang As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim dr As DataRow = ds.Tables("SAM_tClaim").Rows(0)
        Dim DtFrom, DtTo As Date
        Dim StrBad As String = ""
        If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", dr("Brid") & "").Tables(0).Rows.Count = 0 Then
            StrBad = "Brid"
        ElseIf Not Date.TryParse(dr("Fromdate") & "", DtFrom) Then
            StrBad = "Fromdate"
        ElseIf Not Date.TryParse(dr("Todate") & "", DtTo) OrElse DtTo < DtFrom Then
            StrBad = "Todate"
        End If
        If StrBad = "" Then Return {"-1", StrErrMsg}
        Dim StrCaption As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tClaim", StrBad)
        Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrCaption, objTDll.FNReadResource("V002", StrLang, "MSG")), StrCaption)}
    End Function
End Class
