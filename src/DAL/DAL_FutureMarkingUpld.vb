Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the future marking upload screen: rows Acctid, MarkAmt, MarkDt, Remarks, posted
    ''' to SAM_tFutMrkUpldDtl. The flow is DAL_NachUpload's; View reports each bad row as a message.
    ''' </summary>
    Public Class DAL_FutureMarkingUpld
        Inherits DAL_NachUpload

        Public Sub New()
            MyBase.New("SAM_tFutMrkUpldDtl", "Acctid", "MarkAmt", False, {"Acctid", "MarkAmt", "MarkDt", "Remarks"})
        End Sub

        ''' <summary>
        ''' The rows' check of DAL_NachUpload: "-1", or "0" and the bad rows as table "Table" of one
        ''' column, Msg (message V002 naming the account and the row).
        ''' </summary>
        Public Overloads Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim dtMsg As New DataTable("Table")
            dtMsg.Columns.Add("Msg")
            For Each dr As DataRow In FnBadRows(StrXml, StrUnqId).Rows
                dtMsg.Rows.Add(WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Acctid " & dr("Acctid") & " (row " & dr("RowNumber") & ")", objTDll.FNReadResource("V002", "en-US", "MSG")))
            Next
            Return FnRtnBadRows(dtMsg)
        End Function

        ''' <summary>
        ''' The posted markings of the purpose given (the product type) under the menu given, batch by
        ''' batch, as table SAM_tFutMrkUpldDtl: "-1" and the rows, or "0" when there are none.
        ''' </summary>
        Public Function FnExport(ByVal StrXml As String, ByVal StrPrdType As String, ByVal StrMnuId As String, ByVal StrUnqId As String) As String()
            Dim ds As DataSet = FnExecuteOwnDS(StrUnqId, "SELECT d.* FROM ""SAM_tFutMrkUpldDtl"" d JOIN ""SAM_tUpldHdr"" h ON h.""BatchNo"" = d.""BatchNo"" WHERE h.""Purpose"" = $1 AND h.""MnuId"" = $2 ORDER BY d.""BatchNo"", d.""RowNumber""", StrPrdType, StrMnuId)
            ds.Tables(0).TableName = "SAM_tFutMrkUpldDtl"
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
