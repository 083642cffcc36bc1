Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the user creation screen: a user (SAM_tUsr, UsrId and UsrName) and the
    ''' employee behind it (SAM_tUsrEmp, by EmpId), as the screen's TBLCONTROL row names them
    ''' (EmpID, EmpUsrID, EmpBrId, EmpName, EmpDOB, EmpDOJ, EmpDesg, EmpGrade, EmpRoleID, EmpGender,
    ''' Status). A new or changed user awaits approval; the change itself waits in the unauthorised
    ''' store.
    ''' </summary>
    Public Class DAL_UserCreation
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Shared ReadOnly StrCols() As String = {"EmpId", "UsrID", "BrId", "EmpLName", "DOB", "DOJ", "Desgn", "Grade", "DefaultRoleId", "Gender", "StatFlg"}
        Private Shared ReadOnly StrScrCols() As String = {"EmpID", "EmpUsrID", "EmpBrId", "EmpName", "EmpDOB", "EmpDOJ", "EmpDesg", "EmpGrade", "EmpRoleID", "EmpGender", "Status"}

        ''' <summary>The EmpId when the employee is on file, else "".</summary>
        Public Function FuncCRT_sCheckEmpId(ByVal StrUnqId As String, ByVal StrEmpId As String, ByVal AllowOverride As String) As String
            Return FnFirstCell(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""EmpId"" FROM ""SAM_tUsrEmp"" WHERE ""EmpId"" = $1", StrEmpId))
        End Function

        ''' <summary>The UsrId when the user is on file, else "".</summary>
        Public Function FuncCRT_sCheckUsrId(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal AllowOverride As Boolean) As String
            Return FnFirstCell(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrId"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", StrUsrId))
        End Function

        ''' <summary>
        ''' Stores the new user and employee of the screen's TBLCONTROL row, awaiting approval: "-1",
        ''' or "0" and nothing stored when the user ID is taken.
        ''' </summary>
        Public Function FunCRT_sInterest_Concession(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dsScr As DataSet) As String()
            Dim ObjValues() As Object = DAL_BranchCreation.FnScrValues(dsScr, StrScrCols)
            If FuncCRT_sCheckUsrId(StrUnqId, ObjValues(1) & "", False) <> "" Then Return {"0", ""}
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"") VALUES ($1, $2)", ObjValues(1), ObjValues(3))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsrEmp"" (""" & String.Join(""", """, StrCols) & """) VALUES (" & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ")", ObjValues)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' Marks the employee of the screen's TBLCONTROL row as changed and awaiting approval: "1",
        ''' the number marked, or "-1" when the employee is not on file.
        ''' </summary>
        Public Function FuncCRT_smodUser(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dsScr As DataSet) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsrEmp"" SET ""SendToEdit"" = 'Y' WHERE ""EmpId"" = $1", DAL_BranchCreation.FnScrValues(dsScr, StrScrCols)(0))
            Return {If(IntRows > 0, CStr(IntRows), "-1"), ""}
        End Function

        ''' <summary>
        ''' Applies the screen's TBLCONTROL row to its employee and user as approved: "1", the number
        ''' approved, or "-1" when the employee is not on file.
        ''' </summary>
        Public Function FuncCRT_sApproveUser(ByVal StrXml As String, ByVal StrUnqId As String, ByVal dsScr As DataSet) As String()
            Dim ObjValues() As Object = DAL_BranchCreation.FnScrValues(dsScr, StrScrCols)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsrEmp"" SET " & String.Join(", ", StrCols.Skip(2).Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 3))) & ", ""Approve"" = 'Y', ""SendToEdit"" = 'N' WHERE ""EmpId"" = $1 AND ""UsrID"" = $2", ObjValues)
            If IntRows = 0 Then Return {"-1", ""}
            objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsr"" SET ""UsrName"" = $2 WHERE ""UsrId"" = $1", ObjValues(1), ObjValues(3))
            Return {CStr(IntRows), ""}
        End Function

        ''' <summary>"-1" and the user's employee (table "Table") in DataSet XML, or "0" when the user has none.</summary>
        Public Function FuncCRT_sModView(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal AllowOverride As Boolean) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT """ & String.Join(""", """, StrCols) & """ FROM ""SAM_tUsrEmp"" WHERE ""UsrID"" = $1", StrUsrId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>Removes the user's pending change from the unauthorised store.</summary>
        Public Function FnDeleteUnAuth(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrScrMnVal As String, ByVal StrBrId As String) As String()
            Return objuna.FnDeleteUnAuth(StrUnqId, StrMnuId, StrScrMnVal, StrBrId)
        End Function

        Private Function FnFirstCell(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return CStr(ds.Tables(0).Rows(0)(0))
        End Function
    End Class
End Namespace
