Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the MICR upload screen: rows GLHeadId, MicrCode, ChqNo, DrCr, Amount, posted to
    ''' SAM_tMicrUpldDtl. The flow is DAL_HighEdu's (the pending batch kept under its file name).
    ''' </summary>
    Public Class DAL_Micrupload
        Inherits DAL_HighEdu

        Public Sub New()
            MyBase.New("SAM_tMicrUpldDtl", "GLHeadId", "Amount", False, {"GLHeadId", "MicrCode", "ChqNo", "DrCr", "Amount"})
        End Sub

        ''' <summary>
        ''' The View check's first bad row is one with GLHeadId "0" (RowNumber "0") while an earlier
        ''' upload of the same file still waits for approval.
        ''' </summary>
        Protected Overrides Sub FnMoreBadRows(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dtBad As DataTable)
            Dim StrFile As String = objTDll.FnXMLToDS(StrXml).Tables("SAM_tPurpose").Rows(0)("DPurpose") & ""
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrFile).Tables(0).Rows.Count > 0 Then
                Dim drPending As DataRow = dtBad.NewRow
                drPending.ItemArray = {"0", "0"}
                dtBad.Rows.InsertAt(drPending, 0)
            End If
        End Sub
    End Class
End Namespace
