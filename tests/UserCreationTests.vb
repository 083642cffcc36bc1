Imports WELNONO.OM_SysAdmin
''' <summary>The user creation screen, each call as the start makes it.</summary>
Public Class UserCreationTests
    ''' <summary>
    ''' The "E" prefix marks employee IDs; each employee's user ID is "U" followed by the employee
    ''' ID.
    ''' </summary>
    Private ReadOnly StrEmp As String = "E" & StrRun

    ''' <summary>
    ''' The user ID in EmpUsrID is always "U" plus StrEmpId. StrUsr here is only the acting user
    ''' placed in evUsrId, not the user being created.
    ''' </summary>
    Private Function FnUsrReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrEmpId As String, Optional ByVal StrName As String = "Anita Rao", Optional ByVal StrDOB As String = "1990-05-01") As String
        Return FnReq("<TBLCONTROL><EmpID>" & StrEmpId & "</EmpID><EmpUsrID>U" & StrEmpId & "</EmpUsrID><EmpBrId>HO01</EmpBrId><EmpName>" & StrName & "</EmpName><EmpDOB>" & StrDOB & "</EmpDOB><EmpDOJ>2020-06-01</EmpDOJ><EmpDesg/><EmpGrade/><EmpRoleID>TELLER</EmpRoleID><EmpGender>F</EmpGender><Status>A</Status><BrId/></TBLCONTROL>" &
                     "<TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_USRCREATE", "evScrId", "M_USRCREATE", "evLogDt", "2026-12-14", "evBrId", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrEmpId As String, Optional ByVal StrName As String = "Anita Rao", Optional ByVal StrDOB As String = "1990-05-01") As String()
        Return New OM_UserCreation().FnSetToDB(FnUsrReq(StrTag, StrUsr, StrEmpId, StrName, StrDOB), "false")
    End Function

    <Fact>
    Public Sub ANewUserAwaitsApprovalAndIsCheckedForEmployeeAndAge()
        ' NC gives P006, creates the SAM_tUsr row under the derived user ID, and leaves the
        ' SAM_tUsrEmp row unapproved with Approve N.
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrEmp & "a")(1)))
        Assert.Equal("Anita Rao", CStr(FnSql("SELECT ""UsrName"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", "U" & StrEmp & "a")))
        Assert.Equal("N", CStr(FnSql("SELECT ""Approve"" FROM ""SAM_tUsrEmp"" WHERE ""EmpId"" = $1", StrEmp & "a")))
        ' A second NC for the same employee is refused by message text, not by a code.
        Assert.Contains("Employee ID Already Exist", FnSet("NC", "MAKER", StrEmp & "a")(1))
        Assert.Contains("Date Of Birth Invalid", FnSet("NC", "MAKER", StrEmp & "b", StrDOB:="2010-01-01")(1))
        Assert.Null(FnSql("SELECT ""EmpId"" FROM ""SAM_tUsrEmp"" WHERE ""EmpId"" = $1", StrEmp & "b"))
        ' Tag N for an employee already on file reports that the user already exists.
        Assert.Contains("User Already Exist", New OM_UserCreation().FnFetchFrmDB(FnUsrReq("N", "MAKER", StrEmp & "a"), False)(1))
    End Sub

    <Fact>
    Public Sub AUserIDAlreadyTakenOrAJoinBeforeEighteenIsRefusedAndNotQueued()
        ' Only the user ID is taken here; the employee is new. The create must still fail with "0"
        ' and E001, and the count (a Long, hence 0L) shows nothing queued.
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"") VALUES ($1, 'Taken')", "U" & StrEmp & "d")
        Dim StrRet() As String = FnSet("NC", "MAKER", StrEmp & "d")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(0L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrEmp & "d"))
        ' This birth date gives 17 full years at the EmpDOJ join date but over 18 at the log date.
        ' It is refused, which shows the age check uses the join date.
        Assert.Contains("Date Of Birth Invalid", FnSet("NC", "MAKER", StrEmp & "e", StrDOB:="2002-12-15")(1))
        Assert.Null(FnSql("SELECT ""EmpId"" FROM ""SAM_tUsrEmp"" WHERE ""EmpId"" = $1", StrEmp & "e"))
    End Sub

    <Fact>
    Public Sub AChangeIsMarkedAndItsApprovalAppliesItToTheUser()
        FnSet("NC", "MAKER", StrEmp & "c")
        ' A change gives P001 and only marks SAM_tUsrEmp with SendToEdit Y. The checker's A then
        ' copies the new name into SAM_tUsr and leaves nothing pending under M_USRCREATE.
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrEmp & "c", "Anita R Rao")(1)))
        Assert.Equal("Y", CStr(FnSql("SELECT ""SendToEdit"" FROM ""SAM_tUsrEmp"" WHERE ""EmpId"" = $1", StrEmp & "c")))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrEmp & "c", "Anita R Rao")(1)))
        Assert.Equal("Anita R Rao", CStr(FnSql("SELECT ""UsrName"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", "U" & StrEmp & "c")))
        Assert.Equal(0L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_USRCREATE' AND ""TblVal"" = $1", StrEmp & "c"))
        Assert.Contains("<EmpName>Anita R Rao</EmpName>", New OM_UserCreation().FnFetchFrmDB(FnUsrReq("M", "MAKER", StrEmp & "c", ""), False)(1))
        ' An M fetch for an employee not on file reports that the user does not exist.
        Assert.Contains("User Not Exist", New OM_UserCreation().FnFetchFrmDB(FnUsrReq("M", "MAKER", StrEmp & "none", ""), False)(1))
    End Sub

    <Fact>
    Public Sub AChangeOrApprovalOfAnEmployeeNotOnFileIsRefusedAndNotQueued()
        ' Both a change and an approval for an unknown employee fail with "0" and E001, and the
        ' change queues nothing.
        Dim StrRet() As String = FnSet("MC", "MAKER", StrEmp & "f")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(0L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrEmp & "f"))
        StrRet = FnSet("A", "CHECKER", StrEmp & "f")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub
End Class
