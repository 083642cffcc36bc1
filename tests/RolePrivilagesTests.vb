Imports WELNONO.SAM.OM
''' <summary>The role rights screen, each call as the start makes it.</summary>
Public Class RolePrivilagesTests
    Private ReadOnly StrRole As String = "RP" & StrRun

    Public Sub New()
        For Each StrId As String In {StrRole & "a", StrRole & "b", StrRole & "c", StrRole & "d"}
            FnSql("INSERT INTO ""SAM_tRole"" (""UsrRoleID"", ""Description"") VALUES ($1, 'Test role') ON CONFLICT DO NOTHING", StrId)
        Next
    End Sub

    Private Function FnPrvReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRoleId As String, Optional ByVal StrOprtns As String = "V~View|M~Modify", Optional ByVal StrPKID As String = "", Optional ByVal StrMnuId As String = "M_BANK") As String
        Return FnReq("<SAM_tRolePrvlg><UserRoleId>" & StrRoleId & "</UserRoleId><MnuId>" & StrMnuId & "</MnuId><MnuName/><BrId/><TreeControl_TreeData/><OprtnNew_AssignValueApplicable/>" &
                     "<OprtnNew_AssignValueAvailable>" & StrOprtns & "</OprtnNew_AssignValueAvailable><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></SAM_tRolePrvlg>",
                     "evUsrId", StrUsr, "evMnuId", "M_ROLEPRV", "evScrId", "SCR_ROLEPRV", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRoleId As String, Optional ByVal StrOprtns As String = "V~View|M~Modify") As String
        Return FnMsgCodes(New OM_RolePrivilages().FnSetToDB(FnPrvReq(StrTag, StrUsr, StrRoleId, StrOprtns), False)(1))
    End Function

    Private Function FnFetch(ByVal StrTag As String, ByVal StrRoleId As String, Optional ByVal StrPKID As String = "") As String()
        Return New OM_RolePrivilages().FnFetchFrmDB(FnPrvReq(StrTag, "MAKER", StrRoleId, "", StrPKID))
    End Function

    Private Function FnOprtns(ByVal StrRoleId As String) As String
        Return CStr(FnSql("SELECT string_agg(""OprtnId"", '|' ORDER BY ""OprtnId"") FROM ""SAM_tRoleMnuOprtn"" WHERE ""UserRoleId"" = $1", StrRoleId))
    End Function

    <Fact>
    Public Sub NewRightsCountOnceASecondUserApprovesThem()
        Assert.Contains("<OprtnNew_AssignValueApplicable>A~Approve|D~Delete|M~Modify|N~New|R~Reject|V~View</OprtnNew_AssignValueApplicable>", FnFetch("N", StrRole & "a")(1))
        Assert.Equal("P006", FnSet("NC", "MAKER", StrRole & "a"))
        Assert.Equal("M|V", FnOprtns(StrRole & "a"))
        Assert.Equal("N", CStr(FnSql("SELECT ""Approve"" FROM ""SAM_tRolePrvlg"" WHERE ""UserRoleId"" = $1", StrRole & "a")))
        Assert.Equal("V040", FnSet("A", "MAKER", StrRole & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrRole & "a"))
        Dim StrRet As String = FnFetch("V", StrRole & "a")(1)
        Assert.Contains("<OprtnNew_AssignValueAvailable>M~Modify|V~View</OprtnNew_AssignValueAvailable>", StrRet)
        Assert.Contains("<MnuName>Bank settings</MnuName>", StrRet)
    End Sub

    <Fact>
    Public Sub TheFetchChecksTheRoleMenuAndRecord()
        Assert.Equal("V031", FnMsgCodes(FnFetch("N", "NOROLE" & StrRun)(1)))
        Assert.Equal("V017", FnMsgCodes(FnFetch("M", StrRole & "b")(1)))
        FnSet("NC", "MAKER", StrRole & "b")
        Assert.Equal("V027", FnMsgCodes(FnFetch("N", StrRole & "b")(1)))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrRole & "b")(1)))
    End Sub

    <Fact>
    Public Sub AChangeWaitsIsRejectedThenApprovedIntoHistory()
        FnSet("NC", "MAKER", StrRole & "c")
        FnSet("A", "CHECKER", StrRole & "c")
        Assert.Equal("P001", FnSet("MC", "MAKER", StrRole & "c", "N|M|V"))
        Assert.Contains("<OprtnNew_AssignValueAvailable>N|M|V</OprtnNew_AssignValueAvailable>", FnFetch("M", StrRole & "c")(1))
        Assert.Equal("P004", FnSet("R", "CHECKER", StrRole & "c", "N|M|V"))
        Assert.Equal("M|V", FnOprtns(StrRole & "c"))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrRole & "c|M_BANK"))
        FnSet("MC", "MAKER", StrRole & "c", "A|V")
        FnSet("A", "CHECKER", StrRole & "c", "A|V")
        Assert.Equal("A|V", FnOprtns(StrRole & "c"))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"")::text FROM ""SAM_tRolePrvlg_H"" WHERE ""UserRoleId"" = $1", StrRole & "c"))
        Assert.Contains("<OprtnNew_AssignValueAvailable>M~Modify|V~View</OprtnNew_AssignValueAvailable>", FnFetch("H", StrRole & "c", StrHist)(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheRights()
        Assert.Equal("P005", FnMsgCodes(New OM_RolePrivilages().FnSetToDB(FnPrvReq("NF", "MAKER", StrRole & "d", "V", "", "M_DATASRC"), False)(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrRole & "d|M_DATASRC"))
        Assert.Contains("<MnuId>M_DATASRC</MnuId>", FnFetch("G", "", StrPKID)(1))
        FnSet("NC", "MAKER", StrRole & "d")
        Assert.Equal("P002", FnMsgCodes(New OM_RolePrivilages().FnDeleteFrmDB(FnPrvReq("D", "MAKER", StrRole & "d"))(1)))
        Assert.Null(FnSql("SELECT ""OprtnId"" FROM ""SAM_tRoleMnuOprtn"" WHERE ""UserRoleId"" = $1", StrRole & "d"))
    End Sub
End Class
