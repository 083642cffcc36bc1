Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the LS want upload screen: rows Acctid, BrId, Amount, Remarks, posted to
    ''' SAM_tLSWantUpldDtl; View reports a row by Acctid. The flow is DAL_NachUpload's.
    ''' </summary>
    Public Class DAL_LSWant
        Inherits DAL_NachUpload

        Public Sub New()
            MyBase.New("SAM_tLSWantUpldDtl", "Acctid", "Amount", False, {"Acctid", "BrId", "Amount", "Remarks"})
        End Sub

        ''' <summary>The number of batches already posted from the file of that name with rows of the branch.</summary>
        Public Overloads Function FnFilepathValidation(ByVal StrUnqId As String, ByVal StrFilePath As String, ByVal StrBrId As String) As String()
            Dim ds As DataSet = FnExecuteOwnDS(StrUnqId, "SELECT count(*) FROM ""SAM_tUpldHdr"" h WHERE h.""FileName"" = $1 AND EXISTS (SELECT 1 FROM ""SAM_tLSWantUpldDtl"" d WHERE d.""BatchNo"" = h.""BatchNo"" AND d.""BrId"" = $2)", StrFilePath, StrBrId)
            Return {CStr(ds.Tables(0).Rows(0)(0)), ""}
        End Function
    End Class
End Namespace
