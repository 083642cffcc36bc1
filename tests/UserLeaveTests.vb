Imports WELNONO.SAM.OM

''' <summary>The user leave block and unblock screens.</summary>
Public Class UserLeaveTests
    ''' <summary>
    ''' The "UL" prefix plus a letter per test gives each test its own user.
    ''' </summary>
    Private ReadOnly StrUsr As String = "UL" & StrRun

    ''' <summary>
    ''' Counts this user's leave rows with one status; the tests use "B" for an active block and "U"
    ''' for a lifted one.
    ''' </summary>
    Private Function FnBlocks(ByVal StrId As String, ByVal StrStatus As String) As Long
        Return CLng(FnSql("SELECT count(*) FROM ""SAM_tUsrLeaveBlock"" WHERE ""UsrId"" = $1 AND ""BlockStatus"" = $2", StrId, StrStatus))
    End Function

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so this runs before every test. ON
    ''' CONFLICT DO NOTHING lets the nine users a to i be inserted again without error.
    ''' </summary>
    Public Sub New()
        For Each StrSfx As String In {"a", "b", "c", "d", "e", "f", "g", "h", "i"}
            FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"", ""BrId"") VALUES ($1, 'On leave', 'BR01') ON CONFLICT DO NOTHING", StrUsr & StrSfx)
        Next
    End Sub

    <Fact>
    Public Sub ALeaveBlocksTheUserOnceAndIsLifted()
        ' A new leave gives P020 and sets Blocked to Y. Repeating the same request gives P006 and
        ' still leaves a single B row.
        Assert.Equal("P020", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "a"), "false")(1)))
        Assert.Equal("Y", FnUsr("Blocked", StrUsr & "a"))
        Assert.Equal("P006", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "a"), "false")(1)))
        Assert.Equal(1, FnBlocks(StrUsr & "a", "B"))
        ' The unblock screen's M fetch passes empty dates and must return the stored dates and
        ' status B.
        Dim StrRet() As String = New OM_UserLeaveUnBlock().FnFetchFrmDB(FnLvReq("M_LVUNBLK", "M", "MAKER", StrUsr & "a", "", ""))
        Assert.Contains("<FromDate>2026-12-20</FromDate>", StrRet(1))
        Assert.Contains("<BlockStatus>B</BlockStatus>", StrRet(1))
        ' Unblocking gives P020, sets Blocked back to N and leaves one U row. A repeat gives P006.
        Assert.Equal("P020", FnMsgCodes(New OM_UserLeaveUnBlock().FnSetToDB(FnLvReq("M_LVUNBLK", "MC", "MAKER", StrUsr & "a"), "false")(1)))
        Assert.Equal("N", FnUsr("Blocked", StrUsr & "a"))
        Assert.Equal(1, FnBlocks(StrUsr & "a", "U"))
        Assert.Equal("P006", FnMsgCodes(New OM_UserLeaveUnBlock().FnSetToDB(FnLvReq("M_LVUNBLK", "MC", "MAKER", StrUsr & "a"), "false")(1)))
    End Sub

    <Fact>
    Public Sub ANewLeaveShowsTheUserAndAChangeNeedsOrderedDates()
        ' A new-leave fetch shows the user's stored name.
        Assert.Contains("<UsrName>On leave</UsrName>", New OM_UserLeaveBlock().FnFetchFrmDB(FnLvReq("M_LVBLK", "N", "MAKER", StrUsr & "b", "", ""))(1))
        ' A from date later than the to date is refused with V002, and nothing is queued.
        Assert.Equal("V002", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "MC", "MAKER", StrUsr & "b", "2026-12-20", "2026-12-01"), "false")(1)))
        Assert.Null(FnPendingPKID("M_LVBLK", StrUsr & "b"))
    End Sub

    <Fact>
    Public Sub AChangedLeaveWaitsUntilRejected()
        ' An MC here is accepted as pending (P001). The checker's U fetch by PKID shows its dates,
        ' and R (P004) removes the pending row.
        Assert.Equal("P001", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "MC", "MAKER", StrUsr & "c"), "false")(1)))
        Assert.Contains("<FromDate>2026-12-20</FromDate>", New OM_UserLeaveBlock().FnFetchFrmDB(FnLvReq("M_LVBLK", "U", "CHECKER", StrUsr & "c", "", "", FnPendingPKID("M_LVBLK", StrUsr & "c")))(1))
        Assert.Equal("P004", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "R", "CHECKER", StrUsr & "c"), "false")(1)))
        Assert.Null(FnPendingPKID("M_LVBLK", StrUsr & "c"))
    End Sub

    <Fact>
    Public Sub AChangedLeaveApprovedByASecondUserMovesTheBlock()
        Call New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "d"), "false")
        ' After the block, the changed dates wait as P001. Only the checker's A (P003) moves the B
        ' row to the new dates, and the query joins FromDate and ToDate with "|" to check both at
        ' once.
        Assert.Equal("P001", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "MC", "MAKER", StrUsr & "d", "2027-01-05", "2027-01-10"), "false")(1)))
        Assert.Equal("P003", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "A", "CHECKER", StrUsr & "d"), "false")(1)))
        Assert.Equal("2027-01-05|2027-01-10", CStr(FnSql("SELECT ""FromDate"" || '|' || ""ToDate"" FROM ""SAM_tUsrLeaveBlock"" WHERE ""UsrId"" = $1 AND ""BlockStatus"" = 'B'", StrUsr & "d")))
        Assert.Null(FnPendingPKID("M_LVBLK", StrUsr & "d"))
    End Sub

    <Fact>
    Public Sub AnUnblockApprovedByASecondUserLiftsTheBlock()
        Call New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "e"), "false")
        ' The unblock is requested with tag MZ and waits as P001. The checker's A lifts it,
        ' leaving one U row and Blocked N.
        Assert.Equal("P001", FnMsgCodes(New OM_UserLeaveUnBlock().FnSetToDB(FnLvReq("M_LVUNBLK", "MZ", "MAKER", StrUsr & "e"), "false")(1)))
        Assert.Equal("P003", FnMsgCodes(New OM_UserLeaveUnBlock().FnSetToDB(FnLvReq("M_LVUNBLK", "A", "CHECKER", StrUsr & "e"), "false")(1)))
        Assert.Equal(1, FnBlocks(StrUsr & "e", "U"))
        Assert.Equal("N", FnUsr("Blocked", StrUsr & "e"))
        Assert.Null(FnPendingPKID("M_LVUNBLK", StrUsr & "e"))
    End Sub

    <Fact>
    Public Sub ASecondLeaveForABlockedUserFails()
        Call New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "f"), "false")
        ' A second leave with other dates for an already blocked user returns status "0", and the
        ' single B row stays.
        Assert.Equal("0", New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "f", "2027-02-01", "2027-02-10"), "false")(0))
        Assert.Equal(1, FnBlocks(StrUsr & "f", "B"))
    End Sub

    <Fact>
    Public Sub AChangedLeaveOnAMenuWithoutApprovalMovesTheBlock()
        ' Each run inserts a menu with ApprvLvls 0 under its own ID. An MC through that menu still
        ' reports P001 but moves the block at once, with no A step.
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"", ""ApprvLvls"") VALUES ($1, 0)", "M0" & StrUsr)
        Call New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "h"), "false")
        Assert.Equal("P001", FnMsgCodes(New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M0" & StrUsr, "MC", "MAKER", StrUsr & "h", "2027-01-05", "2027-01-10"), "false")(1)))
        Assert.Equal("2027-01-05|2027-01-10", CStr(FnSql("SELECT ""FromDate"" || '|' || ""ToDate"" FROM ""SAM_tUsrLeaveBlock"" WHERE ""UsrId"" = $1 AND ""BlockStatus"" = 'B'", StrUsr & "h")))
    End Sub

    <Fact>
    Public Sub AnUnblockOnAMenuWithoutApprovalLiftsTheBlock()
        ' Same as above for the unblock: through a menu with ApprvLvls 0, MZ lifts the block
        ' without a checker.
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"", ""ApprvLvls"") VALUES ($1, 0)", "MU" & StrUsr)
        Call New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "i"), "false")
        Assert.Equal("P001", FnMsgCodes(New OM_UserLeaveUnBlock().FnSetToDB(FnLvReq("MU" & StrUsr, "MZ", "MAKER", StrUsr & "i"), "false")(1)))
        Assert.Equal(1, FnBlocks(StrUsr & "i", "U"))
        Assert.Equal("N", FnUsr("Blocked", StrUsr & "i"))
    End Sub

    <Fact>
    Public Sub APendingUnblockIsShownWithItsMaker()
        Call New OM_UserLeaveBlock().FnSetToDB(FnLvReq("M_LVBLK", "NC", "MAKER", StrUsr & "g"), "false")
        Call New OM_UserLeaveUnBlock().FnSetToDB(FnLvReq("M_LVUNBLK", "MZ", "MAKER", StrUsr & "g"), "false")
        ' The checker's Z fetch of a pending unblock succeeds ("-1") and shows who made the
        ' request in evModifiedBy.
        Dim StrRet() As String = New OM_UserLeaveUnBlock().FnFetchFrmDB(FnLvReq("M_LVUNBLK", "Z", "CHECKER", StrUsr & "g"))
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<evModifiedBy>MAKER</evModifiedBy>", StrRet(1))
    End Sub
End Class
