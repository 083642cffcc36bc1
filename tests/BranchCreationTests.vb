Imports WELNONO.OM_SysAdmin
''' <summary>The branch setup screen, each call as the start makes it.</summary>
Public Class BranchCreationTests
    ''' <summary>
    ''' Each test adds its own letter to this ID, so no two tests share a branch row or a pending
    ''' row. The leading C keeps these IDs apart from the B-prefixed IDs of BranchEntityTests, which
    ''' also write to SAM_tBrMst.
    ''' </summary>
    Private ReadOnly StrBr As String = "C" & StrRun

    ''' <summary>
    ''' Only the tag, user, branch ID, name and screen ID vary. The menu stays M_BRCREATE, so
    ''' passing another StrScr gives a screen whose ID differs from its menu.
    ''' </summary>
    Private Function FnCrReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBrId As String, Optional ByVal StrName As String = "Station road", Optional ByVal StrScr As String = "M_BRCREATE") As String
        Return FnReq("<TBLCONTROL><BranchID>" & StrBrId & "</BranchID><BranchName>" & StrName & "</BranchName><AlterBrID>HO01</AlterBrID><BusnsDt>2026-12-14</BusnsDt><CBSMigDate/><TBAType>D</TBAType><BrManager/><Designation/><ADDRESS/></TBLCONTROL>" &
                     "<TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK>",
                     "evUsrId", StrUsr, "evMnuId", "M_BRCREATE", "evScrId", StrScr, "evLogDt", "2026-12-14", "evBrId", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' The branch ID goes in as the $1 parameter, but the column name is joined into the quoted
    ''' identifier, so StrCol must match a SAM_tBrMst column exactly.
    ''' </summary>
    Private Function FnBr(ByVal StrCol As String, ByVal StrBrId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId))
    End Function

    <Fact>
    Public Sub ANewBranchAwaitsApprovalAndATakenBranchIDIsRefused()
        ' The first NC for branch a is expected to answer P020, store the branch with Approve N
        ' and queue exactly one pending row under M_BRCREATE.
        Assert.Equal("P020", FnMsgCodes(New OM_BranchCreation().FnSetToDB(FnCrReq("NC", "MAKER", StrBr & "a"), "false")(1)))
        Assert.Equal("N", FnBr("Approve", StrBr & "a"))
        Assert.Equal(1L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_BRCREATE' AND ""TblVal"" = $1", StrBr & "a"))
        ' Once the ID is stored, both a second NC and a new-record fetch (tag N) answer P031.
        Assert.Equal("P031", FnMsgCodes(New OM_BranchCreation().FnSetToDB(FnCrReq("NC", "MAKER", StrBr & "a"), "false")(1)))
        Assert.Equal("P031", FnMsgCodes(New OM_BranchCreation().FnFetchFrmDB(FnCrReq("N", "MAKER", StrBr & "a"), False)(1)))
    End Sub

    <Fact>
    Public Sub AChangeIsMarkedAndItsApprovalAppliesIt()
        ' Branch b must exist before an MC is accepted. The MC sets SendToEdit to Y, and only the
        ' CHECKER's approval writes Lake view, sets Approve to Y, resets SendToEdit and empties
        ' the queue.
        Call New OM_BranchCreation().FnSetToDB(FnCrReq("NC", "MAKER", StrBr & "b"), "false")
        Assert.Equal("P001", FnMsgCodes(New OM_BranchCreation().FnSetToDB(FnCrReq("MC", "MAKER", StrBr & "b", "Lake view"), "false")(1)))
        Assert.Equal("Y", FnBr("SendToEdit", StrBr & "b"))
        Assert.Equal("P003", FnMsgCodes(New OM_BranchCreation().FnSetToDB(FnCrReq("A", "CHECKER", StrBr & "b", "Lake view"), "false")(1)))
        Assert.Equal({"Lake view", "Y", "N"}, {FnBr("BrName", StrBr & "b"), FnBr("Approve", StrBr & "b"), FnBr("SendToEdit", StrBr & "b")})
        Assert.Equal(0L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_BRCREATE' AND ""TblVal"" = $1", StrBr & "b"))
        ' The M fetch sends an empty name, so finding Lake view in the reply shows the name comes
        ' from the stored row.
        Assert.Contains("<BranchName>Lake view</BranchName>", New OM_BranchCreation().FnFetchFrmDB(FnCrReq("M", "MAKER", StrBr & "b", ""), False)(1))
        Assert.Equal("P031", FnMsgCodes(New OM_BranchCreation().FnFetchFrmDB(FnCrReq("M", "MAKER", StrBr & "none", ""), False)(1)))
    End Sub

    <Fact>
    Public Sub ApprovalClearsThePendingBranchOfAScreenNamedApartFromItsMenu()
        ' The count after approval does not filter by menu, so a pending row left for branch c
        ' under either the screen ID or the menu would fail it.
        Call New OM_BranchCreation().FnSetToDB(FnCrReq("NC", "MAKER", StrBr & "c", StrScr:="SCR_BR"), "false")
        Assert.Equal("P003", FnMsgCodes(New OM_BranchCreation().FnSetToDB(FnCrReq("A", "CHECKER", StrBr & "c", StrScr:="SCR_BR"), "false")(1)))
        Assert.Equal(0L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrBr & "c"))
    End Sub

    <Fact>
    Public Sub AChangeOrApprovalOfABranchNotStoredIsRefusedAndNotQueued()
        ' Branch d is never created, so both the MC and the approval answer status 0 with E001,
        ' and the MC must leave nothing queued.
        Dim StrRet() As String = New OM_BranchCreation().FnSetToDB(FnCrReq("MC", "MAKER", StrBr & "d"), "false")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(0L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrBr & "d"))
        StrRet = New OM_BranchCreation().FnSetToDB(FnCrReq("A", "CHECKER", StrBr & "d"), "false")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub
End Class
