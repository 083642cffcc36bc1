Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the branch posting upload screen: rows BrId, AcctId, GLHeadId, Consumercode,
    ''' DrCr, Amount, Narration, posted to SAM_tBrPostUpldDtl. View checks, in the handler's order:
    ''' the accounts (DEP_tAcctMst) and their branches, the GL heads (SAM_tGLHeadMst), the amounts,
    ''' the file name, then FnValidationchk: a consumer code empty, repeated or already posted. The
    ''' flow is DAL_BRSUpload's.
    ''' </summary>
    Public Class DAL_BranchPosting
        Inherits DAL_BRSUpload

        Public Sub New()
            MyBase.New("SAM_tBrPostUpldDtl", "Consumercode", "Amount", {"BrId", "AcctId", "GLHeadId", "Consumercode", "DrCr", "Amount numeric", "Narration"}, True, True)
        End Sub

        ''' <summary>The rows whose account is not one of DEP_tAcctMst: Remarks (the account) and ROwNo (from 1).</summary>
        Public Function FnValidateAcctID_Verify(ByVal StrXml As String, ByVal StrUnqId As String) As DataTable
            Dim LstAcct As HashSet(Of String) = FnKeys(StrUnqId, "SELECT ""AcctID"" FROM ""DEP_tAcctMst""")
            Dim dtBad As New DataTable("Table")
            dtBad.Columns.Add("Remarks")
            dtBad.Columns.Add("ROwNo")
            Dim IntRow As Integer = 0
            For Each dr As DataRow In FnRows(StrXml).Rows
                IntRow += 1
                If Not LstAcct.Contains(dr("AcctId") & "") Then dtBad.Rows.Add(dr("AcctId") & "", CStr(IntRow))
            Next
            Return dtBad
        End Function

        ''' <summary>"-1" when every row's account belongs to the row's branch, else "0".</summary>
        Public Function FnValidateAcctID(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim LstAcct As HashSet(Of String) = FnKeys(StrUnqId, "SELECT ""AcctID"" || '|' || ""BrID"" FROM ""DEP_tAcctMst""")
            Return {If(FnRows(StrXml).Rows.Cast(Of DataRow).All(Function(dr) LstAcct.Contains(dr("AcctId") & "|" & dr("BrId"))), "-1", "0"), ""}
        End Function

        ''' <summary>"-1" when every row's GL head is one of SAM_tGLHeadMst, else "0".</summary>
        Public Function FnValidateGlheadid(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim LstGL As HashSet(Of String) = FnKeys(StrUnqId, "SELECT ""GLHeadId"" FROM ""SAM_tGLHeadMst""")
            Return {If(FnRows(StrXml).Rows.Cast(Of DataRow).All(Function(dr) LstGL.Contains(dr("GLHeadId") & "")), "-1", "0"), ""}
        End Function

        ''' <summary>"-1" when every row's amount is a number not below zero, else "0".</summary>
        Public Function FnValidateNegAmt(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim DecAmt As Decimal
            Return {If(FnRows(StrXml).Rows.Cast(Of DataRow).All(Function(dr) Decimal.TryParse(dr("Amount") & "", DecAmt) AndAlso DecAmt >= 0), "-1", "0"), ""}
        End Function

        ''' <summary>"-1" unless a batch of the same purpose and file name (DPurpose) is posted or waits for approval.</summary>
        Public Function FnValidateFilename(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables("SAM_tPurpose").Rows(0)
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BatchNo"" FROM ""SAM_tUpldHdr"" WHERE ""Purpose"" = $1 AND ""FileName"" = $2 UNION ALL SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1 || '|' || $2", dr("Purpose") & "", dr("DPurpose") & "")
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
