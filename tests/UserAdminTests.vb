Imports WELNONO.SAM.OM

''' <summary>The screens' requests on one user row (table SAM_tUsr, or SAM_tUsrLeaveBlock for the leave screens).</summary>
Friend Module UserReq
    ''' <summary>
    ''' Builds the request for one SAM_tUsr row plus the SAM_tUsrSession block and hands it to FnReq
    ''' with the event fields from FnEnt. StrRole goes into both the available-role list and
    ''' DefaultRoleId, and the list gets a "|" after it, so "TELLER" becomes "TELLER|" and an empty
    ''' role becomes "|" with an empty default. StrPKID fills HDU_PK_ID, which points a fetch or
    ''' confirmation at a pending, draft or history row; it is left empty when no such row is meant.
    ''' </summary>
    Friend Function FnUsrReq(ByVal StrMnu As String, ByVal StrTag As String, ByVal StrBy As String, ByVal StrUsr As String, Optional ByVal StrName As String = "Test user", Optional ByVal StrRole As String = "TELLER", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tUsr><UsrID>" & StrUsr & "</UsrID><UsrName>" & StrName & "</UsrName><BrId>BR01</BrId><UsrRoleId_AssignValueApplicable/><UsrRoleId_AssignValueAvailable>" & StrRole & "|</UsrRoleId_AssignValueAvailable><DefaultRoleId>" & StrRole & "</DefaultRoleId><Lang>en-US</Lang><Blocked>N</Blocked><EmpId>E1</EmpId><DEmpId>Employee</DEmpId><KeyFields>BR01</KeyFields><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID><IsParent>false</IsParent></SAM_tUsr>" &
                     "<SAM_tUsrSession><UsrId>" & StrUsr & "</UsrId><DUsrId>" & StrName & "</DUsrId></SAM_tUsrSession><TBLCONTROL><OprBrID/></TBLCONTROL>", FnEnt(StrMnu, StrTag, StrBy))
    End Function

    ''' <summary>
    ''' Builds the leave-screen request with only the user, the from and to dates and HDU_PK_ID
    ''' filled; all other fields are empty tags. Fetch calls pass empty dates so that the reply
    ''' carries the stored dates.
    ''' </summary>
    Friend Function FnLvReq(ByVal StrMnu As String, ByVal StrTag As String, ByVal StrBy As String, ByVal StrUsr As String, Optional ByVal StrFrom As String = "2026-12-20", Optional ByVal StrTo As String = "2026-12-31", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tUsrLeaveBlock><UsrID>" & StrUsr & "</UsrID><UsrName/><EmpId/><BrId/><DefaultRoleId/><FromDate>" & StrFrom & "</FromDate><ToDate>" & StrTo & "</ToDate><BlockStatus/><Blocked/><UsrRoleId_AssignValueApplicable/><UsrRoleId_AssignValueAvailable/><Lang/><DEmpId/><KeyFields/><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID><IsParent>false</IsParent></SAM_tUsrLeaveBlock>", FnEnt(StrMnu, StrTag, StrBy))
    End Function

    ''' <summary>
    ''' Reads one column of the user's row cast to text. StrCol is spliced into the SQL as a quoted
    ''' identifier, so it must be a column name taken from the test code. The user ID is bound as
    ''' $1.
    ''' </summary>
    Friend Function FnUsr(ByVal StrCol As String, ByVal StrUsr As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """::text FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", StrUsr))
    End Function

    ''' <summary>
    ''' ORDER BY PKID DESC LIMIT 1 picks the newest pending change for this menu and user when
    ''' several exist. The tests use a null result to show that nothing is left waiting.
    ''' </summary>
    Friend Function FnPendingPKID(ByVal StrMnu As String, ByVal StrUsr As String) As String
        Return CStr(FnSql("SELECT ""PKID""::text FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = $1 AND ""TblVal"" = $2 ORDER BY ""PKID"" DESC LIMIT 1", StrMnu, StrUsr))
    End Function

    ''' <summary>
    ''' Event fields as alternating name and value entries: the acting user, the menu, a fixed
    ''' screen, log date and branch, and the operation tag that selects what the call does.
    ''' </summary>
    Private Function FnEnt(ByVal StrMnu As String, ByVal StrTag As String, ByVal StrBy As String) As String()
        Return {"evUsrId", StrBy, "evMnuId", StrMnu, "evScrId", "SCR_USR", "evLogDt", "2026-12-15", "evBrId", "BR01", "evDateTime", "2026-12-15 10:00:00", "evUsrBrwLang", "en-US", "evOprtnTag", StrTag}
    End Function
End Module

''' <summary>The user administration screen, each call as the start makes it.</summary>
Public Class UserAdminTests
    ''' <summary>
    ''' The "UA" prefix keeps these user IDs apart from the other classes' IDs. Each test adds its
    ''' own letter so that no two tests share a row.
    ''' </summary>
    Private ReadOnly StrUsr As String = "UA" & StrRun

    Private Function FnSet(ByVal StrTag As String, ByVal StrBy As String, ByVal StrId As String, Optional ByVal StrName As String = "Test user", Optional ByVal StrPKID As String = "") As String()
        ' Every user-admin save goes through menu M_USRADM with the TELLER role; only the tag, the
        ' acting user, the target, the name and the PKID vary.
        Return New OM_UserAdmin().FnSetToDB(FnUsrReq("M_USRADM", StrTag, StrBy, StrId, StrName, "TELLER", StrPKID), "false")
    End Function

    <Fact>
    Public Sub ANewUserAwaitsApprovalByASecondUser()
        ' Maker-checker order: NC by MAKER gives P006 and stores the row unapproved (Approve N).
        ' The same MAKER then fails to approve it with Prc008. Only CHECKER's A gives P003, and
        ' that approval sets Approve to Y, records the approver and copies the role list into
        ' UsrGroups.
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrUsr & "a")(1)))
        Assert.Equal("N", FnUsr("Approve", StrUsr & "a"))
        Assert.Equal("Prc008", FnMsgCodes(FnSet("A", "MAKER", StrUsr & "a")(1)))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrUsr & "a")(1)))
        Assert.Equal("Y", FnUsr("Approve", StrUsr & "a"))
        Assert.Equal("CHECKER", FnUsr("LstApprvdBy", StrUsr & "a"))
        Assert.Equal("TELLER|", FnUsr("UsrGroups", StrUsr & "a"))
    End Sub

    <Fact>
    Public Sub ATakenOrNamelessUserIsRefused()
        ' Tag N for an ID that already exists is refused with V023. This relies on a user U1 being
        ' present in the database.
        Assert.Equal("V023", FnMsgCodes(New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "N", "MAKER", "U1"))(1)))
        Assert.Equal("V013", FnMsgCodes(FnSet("NC", "MAKER", StrUsr & "b", "")(1)))
        Assert.Null(FnSql("SELECT ""UsrId"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", StrUsr & "b"))
    End Sub

    <Fact>
    Public Sub AModificationWaitsAsPendingUntilRejected()
        ' The row is inserted directly so that it exists without going through the maker-checker
        ' flow first.
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"") VALUES ($1, 'Before')", StrUsr & "c")
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrUsr & "c", "After")(1)))
        ' A modification leaves the stored name alone and only flags the row with SendtoEdit Y
        ' while the change waits.
        Assert.Equal("Y", FnUsr("SendtoEdit", StrUsr & "c"))
        Dim StrRet() As String = New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "U", "CHECKER", StrUsr & "c", "", "TELLER", FnPendingPKID("M_USRADM", StrUsr & "c")))
        Assert.Contains("<UsrName>After</UsrName>", StrRet(1))
        Assert.Contains("<UsrName>After</UsrName>", New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "M", "MAKER", StrUsr & "c", ""))(1))
        ' Rejecting with R gives P004, keeps the stored name and removes the pending row.
        Assert.Equal("P004", FnMsgCodes(FnSet("R", "CHECKER", StrUsr & "c")(1)))
        Assert.Equal("Before", FnUsr("UsrName", StrUsr & "c"))
        Assert.Null(FnPendingPKID("M_USRADM", StrUsr & "c"))
    End Sub

    <Fact>
    Public Sub AnApprovedChangeKeepsTheEarlierVersionAndIsViewed()
        ' The row starts with ADMIN| in UsrGroups. After MC and A it holds the TELLER role list,
        ' and the earlier values must then sit in SAM_tUsr_H.
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"", ""UsrGroups"") VALUES ($1, 'Before', 'ADMIN|')", StrUsr & "d")
        FnSet("MC", "MAKER", StrUsr & "d", "After")
        FnSet("A", "CHECKER", StrUsr & "d")
        Dim StrRet() As String = New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "V", "CHECKER", StrUsr & "d"))
        Assert.Contains("<UsrName>After</UsrName>", StrRet(1))
        Assert.Contains("<UsrRoleId_AssignValueAvailable>TELLER|</UsrRoleId_AssignValueAvailable>", StrRet(1))
        ' FnSql returns a single value, so this expects one history row for this user; that row's
        ' HistPKID drives the H fetch below.
        Dim StrHist As String = CStr(FnSql("SELECT ""HistPKID""::text FROM ""SAM_tUsr_H"" WHERE ""UsrId"" = $1", StrUsr & "d"))
        StrRet = New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "H", "CHECKER", StrUsr & "d", "", "TELLER", StrHist))
        Assert.Contains("<UsrName>Before</UsrName>", StrRet(1))
        Assert.Contains("<UsrRoleId_AssignValueAvailable>ADMIN|</UsrRoleId_AssignValueAvailable>", StrRet(1))
    End Sub

    <Fact>
    Public Sub ADraftIsFetchedAndConfirmed()
        ' NF saves a draft (P005) in SAM_tDraft instead of creating the user. max(PKID) takes the
        ' newest draft for the ID.
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", StrUsr & "e", "Drafted")(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrUsr & "e"))
        ' The G fetch passes an empty user ID, so the draft is found by its PKID alone.
        Assert.Contains("<UsrName>Drafted</UsrName>", New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "G", "MAKER", "", "", "TELLER", StrPKID))(1))
        Assert.Equal("P006", FnMsgCodes(FnSet("GC", "MAKER", StrUsr & "e", "Drafted", StrPKID)(1)))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID))
        Assert.Equal("Drafted", FnUsr("UsrName", StrUsr & "e"))
    End Sub

    <Fact>
    Public Sub AnUnapprovedUserIsNotViewedAndIsDeleted()
        FnSet("NC", "MAKER", StrUsr & "f")
        ' A user still awaiting approval cannot be viewed with V and gets P019.
        Assert.Equal("P019", FnMsgCodes(New OM_UserAdmin().FnFetchFrmDB(FnUsrReq("M_USRADM", "V", "CHECKER", StrUsr & "f"))(1)))
        ' Delete gives P002 and removes both the user row and its pending entry. A second delete
        ' of the same ID returns status "0".
        Assert.Equal("P002", FnMsgCodes(New OM_UserAdmin().FnDeleteFrmDB(FnUsrReq("M_USRADM", "D", "CHECKER", StrUsr & "f"))(1)))
        Assert.Null(FnSql("SELECT ""UsrId"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", StrUsr & "f"))
        Assert.Null(FnPendingPKID("M_USRADM", StrUsr & "f"))
        Assert.Equal("0", New OM_UserAdmin().FnDeleteFrmDB(FnUsrReq("M_USRADM", "D", "CHECKER", StrUsr & "f"))(0))
    End Sub

    <Fact>
    Public Sub AModificationOfAnUnknownUserFailsAndLeavesNothingPending()
        ' MC for an ID with no row fails with status "0" and E001, and nothing is queued.
        Dim StrRet() As String = FnSet("MC", "MAKER", StrUsr & "g", "After")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Null(FnPendingPKID("M_USRADM", StrUsr & "g"))
    End Sub
End Class

''' <summary>The user role change screen.</summary>
Public Class UserRoleChngTests
    ''' <summary>
    ''' The "UR" prefix keeps these IDs apart from the other screens' users.
    ''' </summary>
    Private ReadOnly StrUsr As String = "UR" & StrRun

    <Fact>
    Public Sub ARoleChangeNeedsARoleAndASecondUsersApproval()
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"", ""DefaultRoleId"") VALUES ($1, 'Role user', 'TELLER')", StrUsr)
        ' A role change with an empty role is refused with V013. With ADMIN the change is accepted
        ' as pending (P001), and DefaultRoleId stays TELLER until approval.
        Assert.Equal("V013", FnMsgCodes(New OM_UserRoleChng().FnSetToDB(FnUsrReq("M_USRROLE", "MC", "MAKER", StrUsr, "Role user", ""), "false")(1)))
        Assert.Equal("P001", FnMsgCodes(New OM_UserRoleChng().FnSetToDB(FnUsrReq("M_USRROLE", "MC", "MAKER", StrUsr, "Role user", "ADMIN"), "false")(1)))
        Assert.Equal("TELLER", FnUsr("DefaultRoleId", StrUsr))
        ' The checker's request carries FnUsrReq's default TELLER role, yet approval leaves ADMIN.
        ' So A applies the pending change, not what the approver's screen sends, and it also
        ' rewrites UsrGroups to "ADMIN|".
        Assert.Equal("P003", FnMsgCodes(New OM_UserRoleChng().FnSetToDB(FnUsrReq("M_USRROLE", "A", "CHECKER", StrUsr), "false")(1)))
        Assert.Equal("ADMIN", FnUsr("DefaultRoleId", StrUsr))
        Assert.Equal("ADMIN|", FnUsr("UsrGroups", StrUsr))
    End Sub

    <Fact>
    Public Sub ARoleChangeOfAnUnknownUserFailsAndLeavesNothingPending()
        ' A role change for an unknown user fails with "0" and E001 and queues nothing under
        ' M_USRROLE.
        Dim StrRet() As String = New OM_UserRoleChng().FnSetToDB(FnUsrReq("M_USRROLE", "MC", "MAKER", StrUsr & "x", "Role user", "ADMIN"), "false")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Null(FnPendingPKID("M_USRROLE", StrUsr & "x"))
    End Sub
End Class

''' <summary>The force logout screen.</summary>
Public Class ForceLogoutTests
    Private ReadOnly StrUsr As String = "UF" & StrRun

    <Fact>
    Public Sub ASessionIsShownAndEndedOnce()
        ' The user is inserted as logged in so that there is a session to show and end.
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"", ""LogInStatus"", ""LogInTime"") VALUES ($1, 'Logged in', 'Y', '09:30')", StrUsr)
        Assert.Contains("<LogInStatus>Y</LogInStatus>", New OM_ForceLogout().FnFetchFrmDB(FnUsrReq("M_FLOGOUT", "M", "CHECKER", StrUsr), False)(1))
        Dim StrRet() As String = New OM_ForceLogout().FnSetToDB(FnUsrReq("M_FLOGOUT", "E", "CHECKER", StrUsr), "false")
        Assert.Equal({"-1", "P551"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Contains("<SAM_tUsrSession><UsrId /><DUsrId /></SAM_tUsrSession>", StrRet(1))
        Assert.Equal("N", FnUsr("LogInStatus", StrUsr))
        Assert.Equal("V551", FnMsgCodes(New OM_ForceLogout().FnSetToDB(FnUsrReq("M_FLOGOUT", "E", "CHECKER", StrUsr), "false")(1)))
    End Sub

    <Fact>
    Public Sub AnUnknownUserHasNoSessionToEnd()
        ' E for an ID with no row gives "0" and V031.
        Dim StrRet() As String = New OM_ForceLogout().FnSetToDB(FnUsrReq("M_FLOGOUT", "E", "CHECKER", StrUsr & "x"), "false")
        Assert.Equal({"0", "V031"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub AnUnknownUserIsRefusedOnAScreenThatShowedAnotherUser()
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"", ""LogInStatus"") VALUES ($1, 'Logged in', 'Y')", StrUsr & "y")
        ' One object is reused for two fetches. The refusal for the unknown user must hold even
        ' though the same object showed an existing user just before.
        Dim objOM As New OM_ForceLogout()
        Assert.Equal("-1", objOM.FnFetchFrmDB(FnUsrReq("M_FLOGOUT", "M", "CHECKER", StrUsr & "y"), False)(0))
        Dim StrRet() As String = objOM.FnFetchFrmDB(FnUsrReq("M_FLOGOUT", "M", "CHECKER", StrUsr & "z"), False)
        Assert.Equal({"0", "V031"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub
End Class
