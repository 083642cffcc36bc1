Imports WELNONO.SAM_OM
''' <summary>The branch screen, each call as the start makes it.</summary>
Public Class BranchEntityTests
    ''' <summary>
    ''' Branch IDs here are B plus StrRun plus one letter per test, which keeps each test on its own
    ''' rows of SAM_tBrMst and SAM_tAddDetl.
    ''' </summary>
    Private ReadOnly StrBr As String = "B" & StrRun

    ''' <summary>
    ''' By default the request carries two addresses (types R and C), parent HO01 at level 2 and
    ''' menu M_BRANCH. The name is "Camp " plus the tag, so a stored name shows which operation last
    ''' wrote it; for example, "Camp NC" becomes "Camp MC" after a change. The GL head is "GL" plus
    ''' the branch ID, and StrPKID fills HDU_PK_ID for history and draft fetches.
    ''' </summary>
    Private Function FnBrReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBrId As String, Optional ByVal StrAdd As String = "<ADDS><ADD ADDTYPE=""R"" ADDR1=""5 Camp road""/><ADD ADDTYPE=""C"" ADDR1=""PO Box 9""/></ADDS>", Optional ByVal StrParent As String = "HO01", Optional ByVal StrLevel As String = "2", Optional ByVal StrMnu As String = "M_BRANCH", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tBrMst><BrId>" & StrBrId & "</BrId><BrName>Camp " & StrTag & "</BrName><IsParent>" & StrParent & "</IsParent><HLevel>" & StrLevel & "</HLevel><LowLevel>Y</LowLevel><GLHeadId>GL" & StrBrId & "</GLHeadId><BrType/><Category/><Grade/><BrRefCode/><BrLimit/><BrLCy/><BrMICR/><StatutoryId/><BrManager/><Designation/><DtofBegin/><AlterBrId/></SAM_tBrMst>" &
                     "<SAM_tAddDetl><Address>" & StrAdd & "</Address></SAM_tAddDetl><TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", StrMnu, "evLogDt", "2026-12-14", "evBrId", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Only the menu can be overridden here, so tests that need another address or PKID call
    ''' FnBrReq directly.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBrId As String, Optional ByVal StrMnu As String = "M_BRANCH") As String()
        Return New OM_BranchEntity().FnSetToDB(FnBrReq(StrTag, StrUsr, StrBrId, StrMnu:=StrMnu), "false")
    End Function

    ''' <summary>
    ''' The branch ID is the $1 parameter, and the column name is joined into the quoted identifier.
    ''' </summary>
    Private Function FnBr(ByVal StrCol As String, ByVal StrBrId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId))
    End Function

    <Fact>
    Public Sub ASecondUserApprovesANewBranch()
        ' The approval must come from a user other than the MAKER to answer P003 and set Approve
        ' to Y.
        FnSet("NC", "MAKER", StrBr & "e")
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrBr & "e")(1)))
        Assert.Equal("Y", FnBr("Approve", StrBr & "e"))
    End Sub

    <Fact>
    Public Sub ANewBranchAwaitsApprovalWithItsAddressesAndARejectMarksIt()
        ' NC is expected to answer P006, keep Approve at N and store both addresses under PURPOSE
        ' BRAN with SENDTOEDIT Y, giving a count of 2.
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrBr & "a")(1)))
        Assert.Equal("N", FnBr("Approve", StrBr & "a"))
        Assert.Equal(2L, FnSql("SELECT count(*) FROM ""SAM_tAddDetl"" WHERE ""PURPOSE"" = 'BRAN' AND ""ID"" = $1 AND ""SENDTOEDIT"" = 'Y'", StrBr & "a"))
        ' The MAKER approving its own branch gets V040, so the branch stays pending for the
        ' CHECKER's reject.
        Assert.Equal("V040", FnMsgCodes(FnSet("A", "MAKER", StrBr & "a")(1)))
        Dim StrRet() As String = FnSet("R", "CHECKER", StrBr & "a")
        Assert.Equal({"0", "P004"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("Y", FnBr("Reject", StrBr & "a"))
        ' A second reject of the same branch is refused with E001.
        Assert.Equal("E001", FnMsgCodes(FnSet("R", "CHECKER", StrBr & "a")(1)))
    End Sub

    <Fact>
    Public Sub ADirectChangeKeepsHistoryAndTheViewShowsTheAddress()
        ' Under M_BRANCH_AUTO the NC is stored with LstApprvdBy AUTO and no checker step, so the
        ' MC below acts on an approved branch directly.
        FnSet("NC", "MAKER", StrBr & "b", "M_BRANCH_AUTO")
        Assert.Equal("AUTO", FnBr("LstApprvdBy", StrBr & "b"))
        ' This address has no PURPOSE or ID attributes, and the change is refused with E001,
        ' leaving the stored name at "Camp NC".
        Assert.Equal("E001", FnMsgCodes(New OM_BranchEntity().FnSetToDB(FnBrReq("MC", "MAKER", StrBr & "b", "<ADDS><ADD ADDTYPE=""R"" ADDR1=""7 New road""/></ADDS>", StrMnu:="M_BRANCH_AUTO"), "false")(1)))
        Assert.Equal("Camp NC", FnBr("BrName", StrBr & "b"))
        ' This address names its owner with PURPOSE BRAN and the branch ID, and the same MC is
        ' then accepted and writes "Camp MC".
        Dim StrAdd As String = "<ADDS><ADD PURPOSE=""BRAN"" ID=""" & StrBr & "b"" ADDTYPE=""R"" ADDR1=""7 New road""/></ADDS>"
        Assert.Equal("P001", FnMsgCodes(New OM_BranchEntity().FnSetToDB(FnBrReq("MC", "MAKER", StrBr & "b", StrAdd, StrMnu:="M_BRANCH_AUTO"), "false")(1)))
        Assert.Equal("Camp MC", FnBr("BrName", StrBr & "b"))
        ' The request's address is just "x", so the address found in the V reply must come from
        ' storage.
        Dim StrRet() As String = New OM_BranchEntity().FnFetchFrmDB(FnBrReq("V", "MAKER", StrBr & "b", "x"), False)
        Assert.Contains("ADDR1=""7 New road""", StrRet(1))
        ' The history table keeps the branch as it stood before the MC, so fetching that row (tag
        ' H, HistPKID in HDU_PK_ID) shows "Camp NC".
        Dim StrHist As String = CStr(FnSql("SELECT ""HistPKID"" FROM ""SAM_tBrMst_H"" WHERE ""BrId"" = $1", StrBr & "b"))
        StrRet = New OM_BranchEntity().FnFetchFrmDB(FnBrReq("H", "MAKER", StrBr & "b", "x", StrPKID:=StrHist), False)
        Assert.Contains("<BrName>Camp NC</BrName>", StrRet(1))
    End Sub

    <Fact>
    Public Sub ASavedBranchIsCheckedForAddressGLHeadParentAndKey()
        ' Each refusal in this test leaves branch c unstored, so the next check starts from a
        ' clean slate. An empty address gives V013.
        Assert.Equal("V013", FnMsgCodes(New OM_BranchEntity().FnSetToDB(FnBrReq("NC", "MAKER", StrBr & "c", ""), "false")(1)))
        ' A parent of BR02 at level 1 gives V002, and the reply echoes the BrId that was sent.
        Dim StrRet() As String = New OM_BranchEntity().FnSetToDB(FnBrReq("NC", "MAKER", StrBr & "c", StrParent:="BR02", StrLevel:="1"), "false")
        Assert.Equal("V002", FnMsgCodes(StrRet(1)))
        Assert.Contains("<BrId>" & StrBr & "c</BrId>", StrRet(1))
        ' Giving BR02 this branch's GL head makes the NC clash. The reply then holds several
        ' comma-separated codes ending in V018, status 0, and a single <DETAIL> at the very start;
        ' LastIndexOf returns 0 only if no later one exists.
        FnSql("UPDATE ""SAM_tBrMst"" SET ""GLHeadId"" = $1 WHERE ""BrId"" = 'BR02'", "GL" & StrBr & "c")
        StrRet = FnSet("NC", "MAKER", StrBr & "c")
        Assert.Equal("V018", FnMsgCodes(StrRet(1)).Split(","c).Last)
        Assert.Equal("0", StrRet(0))
        Assert.Equal(0, StrRet(1).LastIndexOf("<DETAIL>"))
        Assert.Null(FnSql("SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBr & "c"))
        ' A stored ID (BR02) gives V023, and an empty ID gives E001 and must not create a row with
        ' an empty BrId.
        StrRet = FnSet("NC", "MAKER", "BR02")
        Assert.Equal({"0", "V023"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        StrRet = FnSet("NC", "MAKER", "")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Null(FnSql("SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = ''"))
        ' A new-record fetch of the existing HO01 gives V023, and a view of an unknown ID gives
        ' V031.
        Assert.Equal("V023", FnMsgCodes(New OM_BranchEntity().FnFetchFrmDB(FnBrReq("N", "MAKER", "HO01"), False)(1)))
        Assert.Equal("V031", FnMsgCodes(New OM_BranchEntity().FnFetchFrmDB(FnBrReq("V", "MAKER", StrBr & "none"), False)(1)))
    End Sub

    <Fact>
    Public Sub ADraftIsSavedAndFetchedBack()
        ' The draft is found again by the largest PKID for its TblVal. The G fetch sends BrId
        ' "other" yet returns branch d, so the draft is looked up by PKID alone.
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", StrBr & "d")(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrBr & "d"))
        Dim StrRet() As String = New OM_BranchEntity().FnFetchFrmDB(FnBrReq("G", "MAKER", "other", StrPKID:=StrPKID), False)
        Assert.Contains("<BrId>" & StrBr & "d</BrId>", StrRet(1))
    End Sub
End Class
