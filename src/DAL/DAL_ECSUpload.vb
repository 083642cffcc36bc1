Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the ECS upload screen: rows Consumercode, AcctId, DueDt, Amount, posted to
    ''' SAM_tECSUpldDtl. A bad row's consumer code is empty or repeated in the batch, or its amount is
    ''' not above zero; while a batch of the same purpose waits for approval, the bad rows also hold
    ''' consumer code "0" (row 0), which the screen reports as an upload not yet approved. The flow is
    ''' DAL_BRSUpload's.
    ''' </summary>
    Public Class DAL_ECSUpload
        Inherits DAL_BRSUpload

        Public Sub New()
            MyBase.New("SAM_tECSUpldDtl", "Consumercode", "Amount", {"Consumercode", "AcctId", "DueDt", "Amount numeric"}, True, False)
        End Sub

        Protected Overrides Sub FnMoreBadRows(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dtBad As DataTable)
            Dim dsPur As DataSet = objTDll.FnXMLToDS(StrXml)
            If Not dsPur.Tables.Contains("SAM_tPurpose") Then Exit Sub
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" LIKE $1 || '|%'", dsPur.Tables("SAM_tPurpose").Rows(0)("Purpose") & "")
            If ds.Tables(0).Rows.Count > 0 Then dtBad.Rows.Add("0", "0")
        End Sub
    End Class
End Namespace
