Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the branch setup screen: the branches (SAM_tBrMst) as the screen's TBLCONTROL
    ''' row names them (BranchID, BranchName, AlterBrID, BusnsDt, CBSMigDate, TBAType, BrManager,
    ''' Designation). A new or changed branch awaits approval; the change itself waits in the
    ''' unauthorised store.
    ''' </summary>
    Public Class DAL_BranchCreation
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Shared ReadOnly StrCols() As String = {"BrId", "BrName", "AlterBrId", "BusinessDate", "CBSMigDate", "TBAType", "BrManager", "Designation"}
        Private Shared ReadOnly StrScrCols() As String = {"BranchID", "BranchName", "AlterBrID", "BusnsDt", "CBSMigDate", "TBAType", "BrManager", "Designation"}

        ''' <summary>The BrId when the branch is stored, else "".</summary>
        Public Function Func_sCheckUsrId(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal AllowOverride As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return CStr(ds.Tables(0).Rows(0)(0))
        End Function

        ''' <summary>Stores the new branch of the screen's TBLCONTROL row, awaiting approval: "-1".</summary>
        Public Function FunBranchCreation(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dsScr As DataSet) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBrMst"" (""" & String.Join(""", """, StrCols) & """, ""Approve"") VALUES (" & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ", 'N')", FnScrValues(dsScr))
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' Marks the branch of the screen's TBLCONTROL row as changed and awaiting approval: "1",
        ''' the number of branches marked, or "-1" when the branch is not stored.
        ''' </summary>
        Public Function FuncCRT_smodUser(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables("TBLCONTROL").Rows(0)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBrMst"" SET ""SendToEdit"" = 'Y' WHERE ""BrId"" = $1", dr("BranchID") & "")
            Return {If(IntRows > 0, CStr(IntRows), "-1"), ""}
        End Function

        ''' <summary>
        ''' Applies the screen's TBLCONTROL row to its branch as approved: "1", the number of
        ''' branches approved, or "-1" when the branch is not stored.
        ''' </summary>
        Public Function FuncCRT_sApproveUser(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dsScr As DataSet) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBrMst"" SET " & String.Join(", ", StrCols.Skip(1).Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 2))) & ", ""Approve"" = 'Y', ""Reject"" = 'N', ""SendToEdit"" = 'N' WHERE ""BrId"" = $1", FnScrValues(dsScr))
            Return {If(IntRows > 0, CStr(IntRows), "-1"), ""}
        End Function

        ''' <summary>"-1" and the stored branch (table "Table") in DataSet XML, or "0" when it is not stored.</summary>
        Public Function FuncCRT_sModView(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal AllowOverride As Boolean) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT """ & String.Join(""", """, StrCols) & """ FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>Removes the branch's pending change from the unauthorised store.</summary>
        Public Function FnDeleteUnAuth(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrScrMnVal As String, ByVal StrBrId As String) As String()
            Return objuna.FnDeleteUnAuth(StrUnqId, StrMnuId, StrScrMnVal, StrBrId)
        End Function

        ''' <summary>The values of the screen's TBLCONTROL row in the order of the columns given (the branch columns when none are).</summary>
        Friend Shared Function FnScrValues(ByVal dsScr As DataSet, Optional ByVal StrColList() As String = Nothing) As Object()
            Dim dr As DataRow = dsScr.Tables("TBLCONTROL").Rows(0)
            Return If(StrColList, StrScrCols).Select(Function(StrCol) If(dr.Table.Columns.Contains(StrCol) AndAlso Not IsDBNull(dr(StrCol)), CStr(dr(StrCol)), Nothing)).ToArray
        End Function
    End Class
End Namespace
