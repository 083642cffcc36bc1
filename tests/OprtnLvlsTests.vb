''' <summary>The approval levels screen, each call as the start makes it.</summary>
Public Class OprtnLvlsTests
    ''' <summary>
    ''' Builds the screen's request: the branch, a defaulter customer, an empty customer row, the
    ''' approval grid wrapped in NewDataSet and the record key in HDU_PK_ID. These go to FnReq
    ''' together with the event name and value pairs. StrGrid defaults to one ITEMDET row for OP01
    ''' with ApprvLvls 2. Passing "" sends an empty NewDataSet. StrCusId only matters to the delete
    ''' calls.
    ''' </summary>
    Private Function FnOlReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBrId As String, Optional ByVal StrGrid As String = "<ITEMDET ScreenId=""SCR01"" OperationID=""OP01"" ApprvLvls=""2"" GrdRecStatus=""""/>", Optional ByVal StrPKID As String = "", Optional ByVal StrCusId As String = "C001") As String
        Return FnReq("<SAM_tBusnsOprtnLvls><BrID>" & StrBrId & "</BrID></SAM_tBusnsOprtnLvls><LON_tDefaultersList><CusID>" & StrCusId & "</CusID><Remarks/></LON_tDefaultersList><CUS_tCusMst><CusID/><MemFName/></CUS_tCusMst>" &
                     "<TBLCONTROL><OprBrID/><GrdAprvlLvls_GrdXml><NewDataSet>" & StrGrid & "</NewDataSet></GrdAprvlLvls_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_OPRLVL", "evScrId", "SCR_OL", "evLogDt", "2026-12-14", "evBrId", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Each call builds a new OM_OprtnLvls and passes the string "false". The tests compare item 0
    ''' of the answer with "-1" or "0" and hand item 1 to FnMsgCodes.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBrId As String, Optional ByVal StrGrid As String = "<ITEMDET ScreenId=""SCR01"" OperationID=""OP01"" ApprvLvls=""2"" GrdRecStatus=""""/>") As String()
        Return New WELNONO.SAM.OM.OM_OprtnLvls().FnSetToDB(FnOlReq(StrTag, StrUsr, StrBrId, StrGrid), "false")
    End Function

    ''' <summary>
    ''' Joins each stored row of the branch, ordered by OperationID, as ID, colon, ApprvLvls, then
    ''' the Approve and Reject flags. One OP01 row with 2 levels, Approve N and Reject N reads
    ''' "OP01:2NN". A branch with no rows reads "" because of coalesce.
    ''' </summary>
    Private Function FnLvls(ByVal StrBrId As String) As String
        Return FnSql("SELECT coalesce(string_agg(""OperationID"" || ':' || ""ApprvLvls"" || ""Approve"" || ""Reject"", ',' ORDER BY ""OperationID""), '') FROM ""SAM_tBusnsOprtnLvls"" WHERE ""BrID"" = $1", StrBrId)
    End Function

    ''' <summary>
    ''' Inserts the branch master row before the level saves that follow. Each test passes its own
    ''' prefix (LA, LB, LM), so no two tests share a branch.
    ''' </summary>
    Private Sub FnNewBranch(ByVal StrBrId As String)
        FnSql("INSERT INTO ""SAM_tBrMst"" (""BrId"", ""BrName"") VALUES ($1, 'Test branch')", StrBrId)
    End Sub

    <Fact>
    Public Sub NewLevelsNeedAValidGridAndASecondUsersApproval()
        Dim StrBr As String = "LA" & StrRun
        FnNewBranch(StrBr)
        ' Both refused saves come before the first valid one: an empty grid answers V013 and a
        ' grid naming OPX answers V002. Only the default grid then answers P006, and FnLvls shows
        ' just that row.
        Assert.Equal("V013", FnMsgCodes(FnSet("NC", "MAKER", StrBr, "")(1)))
        Assert.Equal("V002", FnMsgCodes(FnSet("NC", "MAKER", StrBr, "<ITEMDET ScreenId=""SCR01"" OperationID=""OPX"" ApprvLvls=""1""/>")(1)))
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrBr)(1)))
        Assert.Equal("OP01:2NN", FnLvls(StrBr))
        ' Approval by the same user that saved answers status "0" with V040 and leaves the flags
        ' as they were.
        Dim StrOwn As String() = FnSet("A", "MAKER", StrBr)
        Assert.Equal({"0", "V040"}, {StrOwn(0), FnMsgCodes(StrOwn(1))})
        Dim objOl As New WELNONO.SAM.OM.OM_OprtnLvls()
        ' The approval by another user sets Approve to Y, so the row reads "OP01:2YN".
        Assert.Equal("P003", FnMsgCodes(objOl.FnSetToDB(FnOlReq("A", "CHECKER", StrBr), "false")(1)))
        Assert.Equal("OP01:2YN", FnLvls(StrBr))
        ' The same approval again answers status "0". Only the last code is checked because the
        ' answer can carry several comma-separated codes.
        Dim StrAgain As String() = objOl.FnSetToDB(FnOlReq("A", "CHECKER", StrBr), "false")
        Assert.Equal({"0", "P007"}, {StrAgain(0), FnMsgCodes(StrAgain(1)).Split(","c).Last})
        ' A tag V fetch returns the stored grid with ApprvLvls as an attribute. The same fetch for
        ' a branch that was never created (prefix LNO) answers V002.
        Assert.Contains("ApprvLvls=""2""", New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("V", "MAKER", StrBr))(1))
        Assert.Equal("V002", FnMsgCodes(New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("V", "MAKER", "LNO" & StrRun))(1)))
    End Sub

    <Fact>
    Public Sub AModificationIsApprovedIntoTheHistoryAndNewLevelsRejected()
        Dim StrBr As String = "LB" & StrRun
        FnNewBranch(StrBr)
        ' NC followed by A from a second user gives an approved OP01 row at 2 levels for the
        ' modification to work on.
        FnSet("NC", "MAKER", StrBr)
        FnSet("A", "CHECKER", StrBr)
        ' The MC save with 3 levels leaves the stored row at 2 until a checker approves it. After
        ' approval it reads "OP01:3YN".
        FnSet("MC", "MAKER", StrBr, "<ITEMDET ScreenId=""SCR01"" OperationID=""OP01"" ApprvLvls=""3"" GrdRecStatus=""""/>")
        Assert.Equal("OP01:2YN", FnLvls(StrBr))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrBr)(1)))
        Assert.Equal("OP01:3YN", FnLvls(StrBr))
        ' The newest HistPKID for the branch holds the row as it stood before that approval. A tag
        ' H fetch with it in HDU_PK_ID therefore still shows ApprvLvls="2".
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tBusnsOprtnLvls_H"" WHERE ""BrID"" = $1", StrBr))
        Assert.Contains("ApprvLvls=""2""", New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("H", "MAKER", StrBr, "", StrHist))(1))
        ' The "r" branch gets no master row from FnNewBranch. Rejecting its new levels answers
        ' P004 and keeps the row with Reject Y ("OP01:2NY"). No SAM_tUnAuth entry remains for that
        ' branch afterwards.
        FnSet("NC", "MAKER", StrBr & "r")
        Assert.Equal("P004", FnMsgCodes(FnSet("R", "CHECKER", StrBr & "r")(1)))
        Assert.Equal("OP01:2NY", FnLvls(StrBr & "r"))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_OPRLVL' AND ""TblVal"" = $1", StrBr & "r"))
    End Sub

    <Fact>
    Public Sub APendingModificationShowsUnderMAndUAndASecondUserAppliesIt()
        Dim StrBr As String = "LM" & StrRun
        FnNewBranch(StrBr)
        FnSet("NC", "MAKER", StrBr)
        FnSet("A", "CHECKER", StrBr)
        Dim StrMC As String() = FnSet("MC", "MAKER", StrBr, "<ITEMDET ScreenId=""SCR01"" OperationID=""OP01"" ApprvLvls=""3"" GrdRecStatus=""""/>")
        ' The MC save answers status "-1" and P001. The tag M fetch shows the pending value as an
        ' element, <ApprvLvls>3</ApprvLvls>, not as the grid attribute that tag V returns.
        Assert.Equal({"-1", "P001"}, {StrMC(0), FnMsgCodes(StrMC(1))})
        Assert.Contains("<ApprvLvls>3</ApprvLvls>", New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("M", "MAKER", StrBr, ""))(1))
        ' A second MC save before any approval still answers P001. The single pending entry then
        ' shows 4, both in the tag U fetch keyed by its SAM_tUnAuth PKID and in the applied result
        ' "OP01:4YN".
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrBr, "<ITEMDET ScreenId=""SCR01"" OperationID=""OP01"" ApprvLvls=""4"" GrdRecStatus=""""/>")(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_OPRLVL' AND ""TblVal"" = $1", StrBr))
        Assert.Contains("<ApprvLvls>4</ApprvLvls>", New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("U", "MAKER", StrBr, "", StrPKID))(1))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrBr)(1)))
        Assert.Equal("OP01:4YN", FnLvls(StrBr))
        ' A tag M fetch for a branch that was never created answers V002, as tag V does.
        Assert.Equal("V002", FnMsgCodes(New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("M", "MAKER", "LNO" & StrRun, ""))(1)))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndOnlyAnUnverifiedDefaulterEntryIsDeleted()
        Dim StrBr As String = "LD" & StrRun
        ' A draft (tag NF) is saved without creating the branch. Its newest SAM_tDraft PKID, keyed
        ' by TblVal equal to the branch, is read back for the calls below.
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", StrBr)(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrBr))
        ' The tag G fetch sends an empty branch, so the BrID in the answer can only come from the
        ' draft.
        Assert.Contains("<BrID>" & StrBr & "</BrID>", New WELNONO.SAM.OM.OM_OprtnLvls().FnFetchFrmDB(FnOlReq("G", "MAKER", "", "", StrPKID))(1))
        ' Tag GF returns the draft's branch, and the draft row stays with TblVal unchanged.
        Assert.Contains("<BrID>" & StrBr & "</BrID>", New WELNONO.SAM.OM.OM_OprtnLvls().FnSetToDB(FnOlReq("GF", "MAKER", StrBr, StrPKID:=StrPKID), "false")(1))
        Assert.Equal(StrBr, CStr(FnSql("SELECT coalesce(""TblVal"", 'NULL') FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID)))
        ' Tag GC with the same PKID but another branch (suffix g) saves with P006 and removes the
        ' draft row.
        Assert.Equal("P006", FnMsgCodes(New WELNONO.SAM.OM.OM_OprtnLvls().FnSetToDB(FnOlReq("GC", "MAKER", StrBr & "g", StrPKID:=StrPKID), "false")(1)))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID))
        ' Two customers are set up in the defaulters list: LV with Approve Y and LN with Approve
        ' N.
        FnSql("INSERT INTO ""CUS_tCusMst"" VALUES ($1, 'Test', 'HO01'), ($2, 'Test', 'HO01')", "LV" & StrRun, "LN" & StrRun)
        FnSql("INSERT INTO ""LON_tDefaultersList"" (""CusID"", ""Approve"") VALUES ($1, 'Y'), ($2, 'N')", "LV" & StrRun, "LN" & StrRun)
        ' Deleting the approved LV entry answers V099 and status "0", and the same holds when it
        ' is tried again. Deleting LN answers P002 and its row is gone.
        Assert.Equal("V099", FnMsgCodes(New WELNONO.SAM.OM.OM_OprtnLvls().FnDeleteFrmDB(FnOlReq("D", "MAKER", StrBr, "", "", "LV" & StrRun))(1)))
        Assert.Equal("0", New WELNONO.SAM.OM.OM_OprtnLvls().FnDeleteFrmDB(FnOlReq("D", "MAKER", StrBr, "", "", "LV" & StrRun))(0))
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_OprtnLvls().FnDeleteFrmDB(FnOlReq("D", "MAKER", StrBr, "", "", "LN" & StrRun))(1)))
        Assert.Null(FnSql("SELECT ""CusID"" FROM ""LON_tDefaultersList"" WHERE ""CusID"" = $1", "LN" & StrRun))
    End Sub

    <Fact>
    Public Sub TheCustomersNameIsFilledIn()
        Dim StrXml As String = FnReq("<LON_tDefaultersList><CusID>C001</CusID></LON_tDefaultersList><SAM_tBusnsOprtnLvls><BrID>HO01</BrID></SAM_tBusnsOprtnLvls><CUS_tCusMst><MemFName/></CUS_tCusMst><SAM_tAddDetl><AddXml/></SAM_tAddDetl><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>",
                                     "evUsrId", "MAKER", "evMnuId", "M_OPRLVL", "evScrId", "SCR_OL", "evBrId", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", "N")
        ' FnFillCusDetl is given customer C001 and branch HO01, and the answer's MemFName carries
        ' the name the customer master holds for C001.
        Assert.Contains("<MemFName>Asha Rao</MemFName>", New WELNONO.SAM.OM.OM_OprtnLvls().FnFillCusDetl(StrXml)(1))
    End Sub
End Class
