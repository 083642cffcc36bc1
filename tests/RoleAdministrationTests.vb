Imports WELNONO.SAM.OM
''' <summary>The role screen, each call as the start makes it.</summary>
Public Class RoleAdministrationTests
    ''' <summary>
    ''' Each test appends its own suffix (a to e), so tests do not share a role.
    ''' </summary>
    Private ReadOnly StrRole As String = "R" & StrRun

    Private Function FnRoleReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRoleId As String, Optional ByVal StrDesc As String = "Tellers", Optional ByVal StrPKID As String = "") As String
        ' HDU_PK_ID sits inside SAM_tRole here, unlike the other screens' TBLCONTROLDEF, and
        ' IsParent is always "false".
        Return FnReq("<SAM_tRole><UsrRoleID>" & StrRoleId & "</UsrRoleID><Description>" & StrDesc & "</Description><KeyFields/><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID><IsParent>false</IsParent></SAM_tRole>",
                     "evUsrId", StrUsr, "evMnuId", "M_ROLE", "evScrId", "SCR_ROLE", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRoleId As String, Optional ByVal StrDesc As String = "Tellers") As String
        Return FnMsgCodes(New OM_RoleAdministration().FnSetToDB(FnRoleReq(StrTag, StrUsr, StrRoleId, StrDesc), "false")(1))
    End Function

    Private Function FnRole(ByVal StrCol As String, ByVal StrRoleId As String) As String
        ' StrCol is placed inside the quoted identifier, so it must be an exact column name.
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tRole"" WHERE ""UsrRoleID"" = $1", StrRoleId))
    End Function

    <Fact>
    Public Sub ANewRoleIsApprovedByASecondUserOnly()
        ' A new role is stored with Approve N. Saving it again answers V027.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrRole & "a"))
        Assert.Equal("N", FnRole("Approve", StrRole & "a"))
        Assert.Equal("V027", FnSet("NC", "MAKER", StrRole & "a"))
        ' The maker's approval answers V040 and the checker's answers P003, which sets Approve to
        ' Y.
        Assert.Equal("V040", FnSet("A", "MAKER", StrRole & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrRole & "a"))
        Assert.Equal("Y", FnRole("Approve", StrRole & "a"))
        ' A tag N fetch with an empty role ID answers V013.
        Assert.Equal("V013", FnMsgCodes(New OM_RoleAdministration().FnFetchFrmDB(FnRoleReq("N", "MAKER", ""))(1)))
    End Sub

    <Fact>
    Public Sub AModificationWaitsAndARejectDropsIt()
        FnSet("NC", "MAKER", StrRole & "b")
        FnSet("A", "CHECKER", StrRole & "b")
        ' The MC save answers P001. The tag M fetch shows the new description with evRecStatus U,
        ' while the stored row still says "Tellers".
        Assert.Equal("P001", FnSet("MC", "MAKER", StrRole & "b", "Head tellers"))
        Dim StrRet() As String = New OM_RoleAdministration().FnFetchFrmDB(FnRoleReq("M", "MAKER", StrRole & "b"))
        Assert.Contains("<Description>Head tellers</Description>", StrRet(1))
        Assert.Contains("<evRecStatus>U</evRecStatus>", StrRet(1))
        ' A reject answers P004, keeps "Tellers" and leaves no SAM_tUnAuth row for the role.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrRole & "b", "Head tellers"))
        Assert.Equal("Tellers", FnRole("Description", StrRole & "b"))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrRole & "b"))
    End Sub

    <Fact>
    Public Sub AnApprovedChangeKeepsHistoryAndCanBeViewed()
        FnSet("NC", "MAKER", StrRole & "c")
        ' A tag V fetch before approval answers P019.
        Assert.Equal("P019", FnMsgCodes(New OM_RoleAdministration().FnFetchFrmDB(FnRoleReq("V", "MAKER", StrRole & "c"))(1)))
        FnSet("A", "CHECKER", StrRole & "c")
        FnSet("MC", "MAKER", StrRole & "c", "Cashiers")
        FnSet("A", "CHECKER", StrRole & "c")
        ' After an approved modification, tag V shows "Cashiers" and the newest history row still
        ' holds "Tellers".
        Assert.Contains("<Description>Cashiers</Description>", New OM_RoleAdministration().FnFetchFrmDB(FnRoleReq("V", "MAKER", StrRole & "c"))(1))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tRole_H"" WHERE ""UsrRoleID"" = $1", StrRole & "c"))
        Assert.Contains("<Description>Tellers</Description>", New OM_RoleAdministration().FnFetchFrmDB(FnRoleReq("H", "MAKER", StrRole & "c", "", StrHist))(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheRole()
        ' The draft keeps the description "Draft". The tag G fetch sends an empty role ID, so the
        ' description can only come from the draft.
        Assert.Equal("P005", FnSet("NF", "MAKER", StrRole & "d", "Draft"))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrRole & "d"))
        Assert.Contains("<Description>Draft</Description>", New OM_RoleAdministration().FnFetchFrmDB(FnRoleReq("G", "MAKER", "", "", StrPKID))(1))
        ' The role is saved for real before the delete, which answers P002 and removes the row.
        FnSet("NC", "MAKER", StrRole & "d")
        Assert.Equal("P002", FnMsgCodes(New OM_RoleAdministration().FnDeleteFrmDB(FnRoleReq("D", "MAKER", StrRole & "d"))(1)))
        Assert.Null(FnRole("UsrRoleID", StrRole & "d"))
    End Sub

    <Fact>
    Public Sub AConfirmedDraftThatIsGoneSavesNothing()
        ' A tag GC naming HDU_PK_ID "-1", a draft this test never saved, answers status "0" and
        ' stores no role.
        Assert.Equal("0", New OM_RoleAdministration().FnSetToDB(FnRoleReq("GC", "MAKER", StrRole & "e", "Tellers", "-1"), "false")(0))
        Assert.Null(FnRole("UsrRoleID", StrRole & "e"))
    End Sub
End Class
