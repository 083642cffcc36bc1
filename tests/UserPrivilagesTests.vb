Imports WELNONO.SAM.OM

''' <summary>The user rights screen, each call as the start makes it.</summary>
Public Class UserPrivilagesTests
    Private ReadOnly StrUsr As String = "UP" & StrRun

    Public Sub New()
        For Each StrSfx As String In {"a", "b", "c"}
            FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"") VALUES ($1, 'Rights user') ON CONFLICT DO NOTHING", StrUsr & StrSfx)
        Next
    End Sub

    Private Function FnPrvReq(ByVal StrTag As String, ByVal StrBy As String, ByVal StrUserId As String, Optional ByVal StrOprtns As String = "V~View|M~Modify", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tUsrPrvlg><UserId>" & StrUserId & "</UserId><MnuId>M_BANK</MnuId><MnuName/><BrId/><TreeControl_TreeData/><OprtnNew_AssignValueApplicable/>" &
                     "<OprtnNew_AssignValueAvailable>" & StrOprtns & "</OprtnNew_AssignValueAvailable><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></SAM_tUsrPrvlg>",
                     "evUsrId", StrBy, "evMnuId", "M_USRPRIV", "evScrId", "SCR_USRPRV", "evLogDt", "2026-12-15", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrBy As String, ByVal StrUserId As String, Optional ByVal StrOprtns As String = "V~View|M~Modify") As String
        Return FnMsgCodes(New OM_UserPrivilages().FnSetToDB(FnPrvReq(StrTag, StrBy, StrUserId, StrOprtns), False)(1))
    End Function

    Private Function FnOprtns(ByVal StrUserId As String) As String
        Return CStr(FnSql("SELECT string_agg(""OprtnId"", '|' ORDER BY ""OprtnId"") FROM ""SAM_tUsrMnuOprtn"" WHERE ""UserId"" = $1", StrUserId))
    End Function

    <Fact>
    Public Sub NewRightsCountOnceASecondUserApprovesThem()
        Assert.Contains("<OprtnNew_AssignValueApplicable>A~Approve|D~Delete|M~Modify|N~New|R~Reject|V~View</OprtnNew_AssignValueApplicable>", New OM_UserPrivilages().FnFetchFrmDB(FnPrvReq("N", "MAKER", StrUsr & "a"))(1))
        Assert.Equal("P006", FnSet("NC", "MAKER", StrUsr & "a"))
        Assert.Equal("M|V", FnOprtns(StrUsr & "a"))
        Assert.Equal("V040", FnSet("A", "MAKER", StrUsr & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrUsr & "a"))
        Dim StrRet As String = New OM_UserPrivilages().FnFetchFrmDB(FnPrvReq("V", "MAKER", StrUsr & "a", ""))(1)
        Assert.Contains("<OprtnNew_AssignValueAvailable>M~Modify|V~View</OprtnNew_AssignValueAvailable>", StrRet)
        Assert.Contains("<MnuName>Bank settings</MnuName>", StrRet)
    End Sub

    <Fact>
    Public Sub AnUnknownUserOrTakenRightsAreRefused()
        Assert.Equal("V031", FnMsgCodes(New OM_UserPrivilages().FnFetchFrmDB(FnPrvReq("N", "MAKER", StrUsr & "x"))(1)))
        FnSet("NC", "MAKER", StrUsr & "b")
        Assert.Equal("V027", FnMsgCodes(New OM_UserPrivilages().FnFetchFrmDB(FnPrvReq("N", "MAKER", StrUsr & "b"))(1)))
        Assert.Equal("P019", FnMsgCodes(New OM_UserPrivilages().FnFetchFrmDB(FnPrvReq("V", "MAKER", StrUsr & "b"))(1)))
    End Sub

    <Fact>
    Public Sub AChangeWaitsAsPendingAndARejectKeepsTheRightsAsTheyWere()
        FnSql("INSERT INTO ""SAM_tUsrPrvlg"" (""UserId"", ""MnuId"") VALUES ($1, 'M_BANK')", StrUsr & "c")
        FnSql("INSERT INTO ""SAM_tUsrMnuOprtn"" VALUES ($1, 'M_BANK', 'V')", StrUsr & "c")
        Assert.Equal("P001", FnSet("MC", "MAKER", StrUsr & "c", "N~New"))
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID""::text FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrUsr & "c|M_BANK"))
        Assert.Contains("<OprtnNew_AssignValueAvailable>N~New</OprtnNew_AssignValueAvailable>", New OM_UserPrivilages().FnFetchFrmDB(FnPrvReq("U", "CHECKER", StrUsr & "c", "", StrPKID))(1))
        Assert.Equal("P004", FnSet("R", "CHECKER", StrUsr & "c"))
        Assert.Equal("V", FnOprtns(StrUsr & "c"))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrUsr & "c|M_BANK"))
    End Sub
End Class
