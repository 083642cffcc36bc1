Imports WELNONO.OM_SysAdmin
''' <summary>The bank statement, branch posting, closure, corporate account, interest difference, cess and ECS upload screens, each call as the start makes it.</summary>
Public Class UploadTests
    ''' <summary>A request of an upload screen: its SAM_tPurpose row (file name made unique to the run), the rows, and the entity variables.</summary>
    Friend Shared Function FnUpReq(ByVal StrMnu As String, ByVal StrPurpose As String, ByVal StrFile As String, ByVal StrRows As String, ByVal StrTag As String, ByVal StrUsr As String, Optional ByVal StrPKID As String = "", Optional ByVal StrValueDt As String = "2026-12-14") As String
        ' DPurpose and FilePath are both the file name plus the run suffix, so the pending
        ' SAM_tUnAuth key reads Purpose|DPurpose, for example "BRS|a" plus the suffix, as the
        ' tests query it. Totrows 2 and Totamt 30 are fixed, and the value date can be overridden.
        Return FnReq("<SAM_tPurpose><Purpose>" & StrPurpose & "</Purpose><Valuedt>" & StrValueDt & "</Valuedt><Totrows>2</Totrows><Totamt>30</Totamt><TotDrAmt>30</TotDrAmt><CreditGL>GL1</CreditGL><DebitGL>GL2</DebitGL>" &
                     "<DPurpose>" & StrFile & StrRun & "</DPurpose><FilePath>" & StrFile & StrRun & "</FilePath></SAM_tPurpose>" & StrRows & "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evScrId", "S_UP", "evUsrBrwLang", "en-US", "evOprtnTag", StrTag, "evMnuId", StrMnu, "evBusnsDt", "2026-12-14", "evDateTime", StrRun, "evBrId", "BR01")
    End Function

    ''' <summary>Rows of the screen XML table SAM_tBrMst, one a key: the key column, and an amount column where one is named.</summary>
    Friend Shared Function FnRows(ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal ParamArray StrKeys() As String) As String
        ' Each key becomes one SAM_tBrMst element, with amount 15 when a column is named; for
        ' example FnRows("Acctid", "", "K") gives <SAM_tBrMst><Acctid>K</Acctid></SAM_tBrMst>. Two
        ' such rows make the 30 that the header states.
        Return String.Concat(StrKeys.Select(Function(StrKey) "<SAM_tBrMst><" & StrKeyCol & ">" & StrKey & "</" & StrKeyCol & ">" & If(StrAmtCol = "", "", "<" & StrAmtCol & ">15</" & StrAmtCol & ">") & "</SAM_tBrMst>"))
    End Function

    ''' <summary>A button of an upload screen (View writes its bad rows to the file given).</summary>
    Friend Shared Function FnUi(ByVal objOM As Object, ByVal StrXml As String, ByVal StrCtrl As String, Optional ByVal StrFile As String = "") As String()
        ' objOM is typed Object, so FnCallFrmUIEvent is bound late; it gets the control id, the
        ' event "Click" and the file, and its answer is cast to String().
        Return CType(objOM.FnCallFrmUIEvent(StrXml, StrCtrl, "Click", StrFile), String())
    End Function

    ''' <summary>
    ''' Ends the user's key, as the start's process ends there.
    ''' </summary>
    Friend Shared Sub FnEndKey(ByVal StrUsr As String)
        ' The key is the user, then evScrId, then evDateTime as FnUpReq sets them; for MAKER that
        ' is "MAKERS_UP" plus the run suffix, the same key the refusal test closes by literal.
        Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection(StrUsr & "S_UP" & StrRun)
    End Sub

    ''' <summary>
    ''' Counts the pending SAM_tUnAuth entries whose TblVal is the given value plus the run suffix.
    ''' </summary>
    Friend Shared Function FnPending(ByVal StrTblVal As String) As Long
        Return CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrTblVal & StrRun))
    End Function

    <Fact>
    Public Sub BRSViewReportsBadRowsAndAWrongValueDate()
        ' View writes the bad rows to this temporary file. The duplicate cheque is reported at row
        ' 2 and the empty cheque at row 3.
        Dim StrFile As String = IO.Path.GetTempFileName
        Dim StrRet() As String = FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "v", FnRows("REF_CHQ_NO", "Amount", "C1" & StrRun, "C1" & StrRun, ""), "U", "MAKER"), "BTNBtnView", StrFile)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal({"Cheque No:C1" & StrRun & "|Row Number:2", "Cheque No:|Row Number:3"}, IO.File.ReadAllLines(StrFile))
        ' A different value date fails with V002 even for one unique cheque; the same row with the
        ' default date passes with "-1".
        StrRet = FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "v", FnRows("REF_CHQ_NO", "Amount", "C2" & StrRun), "U", "MAKER", "", "2027-01-01"), "BTNBtnView", StrFile)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("-1", FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "v", FnRows("REF_CHQ_NO", "Amount", "C2" & StrRun), "U", "MAKER"), "BTNBtnView", StrFile)(0))
    End Sub

    <Fact>
    Public Sub BRSUploadWaitsForASecondUserWhoPostsTheRows()
        Dim StrRows As String = FnRows("REF_CHQ_NO", "Amount", "A1" & StrRun, "A2" & StrRun)
        ' The maker's upload answers "-1" and is pending under "BRS|a", and the checker's U fetch
        ' by PKID shows its rows. The maker's own approval gives P010, and the maker's key is
        ' closed before the checker approves (P023). That approval posts two detail rows under a
        ' header created by MAKER and leaves nothing pending.
        Assert.Equal("-1", FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "a", StrRows, "U", "MAKER"), "BTNBtnUpload", "")(0))
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "BRS|a" & StrRun))
        Assert.Contains("A2" & StrRun, New OM_BRSUpload().FnFetchFrmDB(FnUpReq("M_BRSUPLD", "BRS", "a", "", "U", "CHECKER", StrPKID))(1))
        Assert.Equal("P010", FnMsgCodes(New OM_BRSUpload().FnSetToDB(FnUpReq("M_BRSUPLD", "BRS", "a", "", "A", "MAKER"), False)(1)))
        FnEndKey("MAKER")
        Assert.Equal("P023", FnMsgCodes(New OM_BRSUpload().FnSetToDB(FnUpReq("M_BRSUPLD", "BRS", "a", "", "A", "CHECKER"), False)(1)))
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM ""SAM_tBRSUpldDtl"" d JOIN ""SAM_tUpldHdr"" h USING (""BatchNo"") WHERE h.""FileName"" = $1 AND h.""CrtdBy"" = 'MAKER'", "a" & StrRun)))
        Assert.Equal(0L, FnPending("BRS|a"))
    End Sub

    <Fact>
    Public Sub BRSRejectDropsThePendingBatch()
        ' A rejection answers P004 and leaves no entry pending.
        FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "r", FnRows("REF_CHQ_NO", "Amount", "R1" & StrRun), "U", "MAKER"), "BTNBtnUpload", "")
        Assert.Equal("P004", FnMsgCodes(New OM_BRSUpload().FnSetToDB(FnUpReq("M_BRSUPLD", "BRS", "r", "", "R", "CHECKER"), False)(1)))
        Assert.Equal(0L, FnPending("BRS|r"))
    End Sub

    ''' <summary>Two accounts of branch BR01 for this run, which the account screens' rows name.</summary>
    Public Sub New()
        ' Seeds two accounts of branch BR01 before each test. The VALUES list is positional, so it
        ' follows the column order of DEP_tAcctMst.
        For Each StrAcct As String In {"A1" & StrRun, "A2" & StrRun}
            FnSql("INSERT INTO ""DEP_tAcctMst"" VALUES ('BR01', 'SB01', $1, 'Test account', 'A') ON CONFLICT DO NOTHING", StrAcct)
        Next
    End Sub

    ''' <summary>
    ''' One screen's flow: View reports the bad rows given (first line of the file as given), the
    ''' good rows are uploaded and a second user's approval posts both to the screen's table; a
    ''' second upload is rejected and leaves nothing pending.
    ''' </summary>
    Friend Shared Sub FnUploadFlow(ByVal FnOM As Func(Of Object), ByVal StrMnu As String, ByVal StrGood As String, ByVal StrBad As String, ByVal StrBadLine As String, ByVal StrDtlTbl As String)
        ' The purpose "P" plus the run suffix plus the menu keeps each screen's batches apart. The
        ' batch names are b for bad rows, g for good rows and r for the batch that gets rejected.
        Dim StrFile As String = IO.Path.GetTempFileName
        Dim StrPur As String = "P" & StrRun & StrMnu
        ' View of the bad rows answers "0" and writes them to the file; only the file's first line
        ' is compared.
        Assert.Equal("0", FnUi(FnOM(), FnUpReq(StrMnu, StrPur, "b", StrBad, "U", "MAKER"), "BTNBtnView", StrFile)(0))
        Assert.Equal(StrBadLine, IO.File.ReadAllLines(StrFile)(0))
        Assert.Equal("-1", FnUi(FnOM(), FnUpReq(StrMnu, StrPur, "g", StrGood, "U", "MAKER"), "BTNBtnView", StrFile)(0))
        ' The good rows are uploaded and approved, and the approval must post both of them into
        ' the screen's detail table under a header with FileName g plus the suffix and this menu.
        FnUi(FnOM(), FnUpReq(StrMnu, StrPur, "g", StrGood, "U", "MAKER"), "BTNBtnUpload")
        Assert.Equal("-1", CType(FnOM().FnSetToDB(FnUpReq(StrMnu, StrPur, "g", "", "A", "CHECKER"), False), String())(0))
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM """ & StrDtlTbl & """ JOIN ""SAM_tUpldHdr"" USING (""BatchNo"") WHERE ""FileName"" = $1 AND ""MnuId"" = $2", "g" & StrRun, StrMnu)))
        ' The second batch is rejected. The LIKE pattern '%r' || $2 matches any TblVal ending in
        ' "r" plus the run suffix, and none may remain.
        FnUi(FnOM(), FnUpReq(StrMnu, StrPur, "r", StrGood, "U", "MAKER"), "BTNBtnUpload")
        Assert.Equal("-1", CType(FnOM().FnSetToDB(FnUpReq(StrMnu, StrPur, "r", "", "R", "CHECKER"), False), String())(0))
        Assert.Equal(0L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = $1 AND ""TblVal"" LIKE '%r' || $2", StrMnu, StrRun)))
    End Sub

    <Fact>
    Public Sub CloseacctPostsClosuresOfOpenAccountsOnce()
        ' Account SB1003 is the bad row. After the flow's approval, viewing another upload of A1
        ' is refused with "0".
        FnUploadFlow(Function() New OM_CloseacctUp, "M_CLOSEUP", FnRows("Acctid", "", "A1" & StrRun, "A2" & StrRun), FnRows("Acctid", "", "SB1003"), "Acctid:SB1003|Row Number:1", "SAM_tCloseAcctUpldDtl")
        Assert.Equal("0", FnUi(New OM_CloseacctUp, FnUpReq("M_CLOSEUP", "P" & StrRun & "M_CLOSEUP", "x", FnRows("Acctid", "", "A1" & StrRun), "U", "MAKER"), "BTNBtnView", IO.Path.GetTempFileName)(0))
    End Sub

    <Fact>
    Public Sub CoroacctPostsKnownAccounts()
        FnUploadFlow(Function() New OM_CoroacctUp, "M_COROUP", FnRows("Acctid", "", "A1" & StrRun, "A2" & StrRun), FnRows("Acctid", "", "NO" & StrRun), "Acctid:NO" & StrRun & "|Row Number:1", "SAM_tCorpAcctUpldDtl")
    End Sub

    <Fact>
    Public Sub DiffintereRefusesADifferenceNotAboveZero()
        ' A row with IntDiff 0 is reported as the bad row 1.
        FnUploadFlow(Function() New OM_DiffintereUp, "M_DIFFINT", FnRows("Acctid", "IntDiff", "A1" & StrRun, "A2" & StrRun), "<SAM_tBrMst><Acctid>A1" & StrRun & "</Acctid><IntDiff>0</IntDiff></SAM_tBrMst>", "Acctid:A1" & StrRun & "|Row Number:1", "SAM_tDiffIntUpldDtl")
    End Sub

    <Fact>
    Public Sub EduCessPostsKnownGLHeadsOnceABatch()
        ' GL100 given twice is reported at row 2, and GL300 is accepted alongside GL100.
        FnUploadFlow(Function() New OM_EduCess, "M_EDUCESS", FnRows("GLHeadId", "Amount", "GL100", "GL300"), FnRows("GLHeadId", "Amount", "GL100", "GL100"), "GLHeadId:GL100|Row Number:2", "SAM_tCessUpldDtl")
    End Sub

    <Fact>
    Public Sub ECSReportsABatchStillWaitingForApproval()
        ' The empty consumer code is the bad row 1. Batch w is then left pending, and a View of
        ' another batch writes the single line "Consumer Code:0|Row Number:0".
        FnUploadFlow(Function() New OM_ECSUpload, "M_ECSUPLD", FnRows("Consumercode", "Amount", "E1" & StrRun, "E2" & StrRun), FnRows("Consumercode", "Amount", "", "E3" & StrRun), "Consumer Code:|Row Number:1", "SAM_tECSUpldDtl")
        FnUi(New OM_ECSUpload, FnUpReq("M_ECSUPLD", "P" & StrRun & "M_ECSUPLD", "w", FnRows("Consumercode", "Amount", "E4" & StrRun), "U", "MAKER"), "BTNBtnUpload")
        Dim StrFile As String = IO.Path.GetTempFileName
        FnUi(New OM_ECSUpload, FnUpReq("M_ECSUPLD", "P" & StrRun & "M_ECSUPLD", "w2", FnRows("Consumercode", "Amount", "E5" & StrRun), "U", "MAKER"), "BTNBtnView", StrFile)
        Assert.Equal({"Consumer Code:0|Row Number:0"}, IO.File.ReadAllLines(StrFile))
    End Sub

    ''' <summary>A branch posting row of this run's account A1 (branch BR01).</summary>
    Private Shared Function FnBrRow(ByVal StrCode As String, Optional ByVal StrBr As String = "BR01", Optional ByVal StrAcct As String = "A1", Optional ByVal StrGL As String = "GL200", Optional ByVal StrAmt As String = "15") As String
        ' The defaults make a good row, and each case overrides one field; the account always gets
        ' the run suffix, for example A1 plus the suffix.
        Return "<SAM_tBrMst><BrId>" & StrBr & "</BrId><AcctId>" & StrAcct & StrRun & "</AcctId><GLHeadId>" & StrGL & "</GLHeadId><Consumercode>" & StrCode & StrRun & "</Consumercode><Amount>" & StrAmt & "</Amount></SAM_tBrMst>"
    End Function

    <Fact>
    Public Sub BranchPostingPostsCheckedRows()
        ' B3 given twice is reported at row 2. The maker's own approval of batch m gives P010, and
        ' the maker's key is then closed.
        FnUploadFlow(Function() New OM_BranchPosting, "M_BRPOST", FnBrRow("B1") & FnBrRow("B2"), FnBrRow("B3") & FnBrRow("B3"), "Consumer Code:B3" & StrRun & "|Row Number:2", "SAM_tBrPostUpldDtl")
        FnUi(New OM_BranchPosting, FnUpReq("M_BRPOST", "P" & StrRun & "M_BRPOST", "m", FnBrRow("B4"), "U", "MAKER"), "BTNBtnUpload")
        Assert.Equal("P010", FnMsgCodes(New OM_BranchPosting().FnSetToDB(FnUpReq("M_BRPOST", "P" & StrRun & "M_BRPOST", "m", "", "A", "MAKER"), False)(1)))
        FnEndKey("MAKER")
    End Sub

    <Fact>
    Public Sub BranchPostingChecksAccountsBranchesGLHeadsAmountsAndTheFile()
        ' Each case changes one field, and its expected text must appear in the second element: an
        ' unknown account, an account of branch BR02, GL999 and a negative amount.
        For Each StrCase() As String In {({FnBrRow("C1", , "NO"), "NO" & StrRun & " and RowNumber - 1,"}), ({FnBrRow("C1", "BR02"), "BrID and AcctID"}), ({FnBrRow("C1", , , "GL999"), "GlheadID"}),
                                         ({FnBrRow("C1", , , , "-1"), "Negative Amount"})}
            Dim StrRet() As String = FnUi(New OM_BranchPosting, FnUpReq("M_BRPOST", "P" & StrRun & "M_BRPOST", "c", StrCase(0), "U", "MAKER"), "BTNBtnView")
            Assert.Equal("0", StrRet(0))
            Assert.Contains(StrCase(1), StrRet(1))
        Next
        ' Once file f is uploaded, a View of different rows under the same file name answers
        ' "Excel Already Exists".
        FnUi(New OM_BranchPosting, FnUpReq("M_BRPOST", "P" & StrRun & "M_BRPOST", "f", FnBrRow("C2"), "U", "MAKER"), "BTNBtnUpload")
        Assert.Contains("Excel Already Exists", FnUi(New OM_BranchPosting, FnUpReq("M_BRPOST", "P" & StrRun & "M_BRPOST", "f", FnBrRow("C3"), "U", "MAKER"), "BTNBtnView")(1))
    End Sub

    ''' <summary>The screens of this class but the cess upload, by menu.</summary>
    Private Shared ReadOnly ColnScreens As New Dictionary(Of String, Func(Of Object)) From {{"M_BRSUPLD", Function() New OM_BRSUpload}, {"M_BRPOST", Function() New OM_BranchPosting},
        {"M_CLOSEUP", Function() New OM_CloseacctUp}, {"M_COROUP", Function() New OM_CoroacctUp}, {"M_DIFFINT", Function() New OM_DiffintereUp}, {"M_ECSUPLD", Function() New OM_ECSUpload}}

    ''' <summary>
    ''' The maker's own approval is refused and leaves nothing open on the maker's key (its lock would
    ''' hold the checker back); a rejection drops the batch, and one that finds nothing pending fails.
    ''' </summary>
    <Fact>
    Public Sub UploadRefusalReleasesTheKeyAndARejectOfNothingFails()
        ' Purposes start with "Q" so they do not meet the flow test's "P" batches. Every screen is
        ' sent the same Acctid row.
        For Each objScr As KeyValuePair(Of String, Func(Of Object)) In ColnScreens
            Dim StrPur As String = "Q" & StrRun & objScr.Key
            FnUi(objScr.Value.Invoke(), FnUpReq(objScr.Key, StrPur, "k", FnRows("Acctid", "", "A1" & StrRun), "U", "MAKER"), "BTNBtnUpload")
            Assert.Equal("P010", FnMsgCodes(CType(objScr.Value.Invoke().FnSetToDB(FnUpReq(objScr.Key, StrPur, "k", "", "A", "MAKER"), False), String())(1)))
            ' FuncCloseConnection must return False for the maker's key, meaning nothing was left
            ' open after the refused approval. The menu is passed as the failure message.
            Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("MAKERS_UP" & StrRun), objScr.Key)
            ' The first rejection drops the batch with "-1", and a second finds nothing and
            ' answers "0"; the menu sits in both arrays so a failure names the screen.
            Assert.Equal("-1", CType(objScr.Value.Invoke().FnSetToDB(FnUpReq(objScr.Key, StrPur, "k", "", "R", "CHECKER"), False), String())(0))
            Assert.Equal({objScr.Key, "0"}, {objScr.Key, CType(objScr.Value.Invoke().FnSetToDB(FnUpReq(objScr.Key, StrPur, "k", "", "R", "CHECKER"), False), String())(0)})
        Next
    End Sub

    ''' <summary>
    ''' The checker's fetch of a pending batch tells it pending (by Purpose|DPurpose, whatever the
    ''' file's path), and a fetch of a batch no longer pending fails instead of answering nothing.
    ''' </summary>
    <Fact>
    Public Sub UploadFetchTellsThePendingBatchAndFailsOnAGoneOne()
        For Each objScr As KeyValuePair(Of String, Func(Of Object)) In ColnScreens
            Dim StrPur As String = "Q" & StrRun & objScr.Key
            ' The pending entry is found by Purpose|DPurpose, here the purpose plus "|u" plus the
            ' run suffix.
            FnUi(objScr.Value.Invoke(), FnUpReq(objScr.Key, StrPur, "u", FnRows("Acctid", "", "A1" & StrRun), "U", "MAKER"), "BTNBtnUpload")
            Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrPur & "|u" & StrRun))
            ' Replace puts "C:/up/" before the file path, so the checker's path differs from the
            ' maker's while DPurpose stays the same.
            Dim StrRet() As String = CType(objScr.Value.Invoke().FnFetchFrmDB(Replace(FnUpReq(objScr.Key, StrPur, "u", "", "U", "CHECKER", StrPKID), "<FilePath>", "<FilePath>C:/up/")), String())
            ' The fetch must answer "-1" with evRecStatus U inside ENTVAR, and a fetch with PKID
            ' "0" must throw.
            Assert.Equal({objScr.Key, "-1", "U"}, {objScr.Key, StrRet(0), Xml.Linq.XElement.Parse(StrRet(1)).Element("ENTVAR").Element("evRecStatus").Value})
            Assert.ThrowsAny(Of Exception)(Function() objScr.Value.Invoke().FnFetchFrmDB(FnUpReq(objScr.Key, StrPur, "u", "", "U", "CHECKER", "0")))
        Next
    End Sub
End Class
