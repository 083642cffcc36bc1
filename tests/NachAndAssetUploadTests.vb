Imports WELNONO.OM_SysAdmin
''' <summary>The fixed asset, future marking, higher education, LS want, MICR, NHB claim and NACH upload screens, each call as the start makes it.</summary>
Public Class NachAndAssetUploadTests
    ''' <summary>A request of an upload screen: its SAM_tPurpose row (file name made unique to the run), the rows, and the entity variables.</summary>
    Private Shared Function FnUpReq(ByVal StrMnu As String, ByVal StrPurpose As String, ByVal StrFile As String, ByVal StrRows As String, ByVal StrTag As String, ByVal StrUsr As String, Optional ByVal StrPKID As String = "", Optional ByVal StrValueDt As String = "2026-12-14") As String
        ' The file name goes into both DPurpose and FilePath with the run value appended, so each
        ' run has its own batch. The totals are fixed at two rows, 30 in all and 15 debit. StrPKID
        ' fills HDU_PK_ID for fetches by a pending key, and StrValueDt lets a test send a wrong or
        ' unparsable value date.
        Return FnReq("<SAM_tPurpose><Purpose>" & StrPurpose & "</Purpose><Valuedt>" & StrValueDt & "</Valuedt><Totrows>2</Totrows><Totamt>30</Totamt><TotDrAmt>15</TotDrAmt>" &
                     "<DPurpose>" & StrFile & StrRun & "</DPurpose><FilePath>" & StrFile & StrRun & "</FilePath></SAM_tPurpose>" & StrRows & "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evScrId", "S_UP12", "evUsrBrwLang", "en-US", "evOprtnTag", StrTag, "evMnuId", StrMnu, "evBusnsDt", "2026-12-14", "evDateTime", StrRun, "evBrId", "BR01")
    End Function

    ''' <summary>Rows of the screen XML table SAM_tBrMst, one a key, each with the amount 15 where an amount column is named.</summary>
    Private Shared Function FnRows(ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal ParamArray StrKeys() As String) As String
        ' Each key becomes one row with branch BR01. An empty StrAmtCol drops the amount element,
        ' and the view tests use this to make a row bad. For example, FnRows("Acctid", "", "L3")
        ' gives one row with Acctid L3 and no amount.
        Return String.Concat(StrKeys.Select(Function(StrKey) "<SAM_tBrMst><" & StrKeyCol & ">" & StrKey & "</" & StrKeyCol & "><BrId>BR01</BrId>" & If(StrAmtCol = "", "", "<" & StrAmtCol & ">15</" & StrAmtCol & ">") & "</SAM_tBrMst>"))
    End Function

    ''' <summary>
    ''' The screen classes differ in type, so the call is late-bound on Object, which needs Option
    ''' Strict Off. Every event is sent as "Click", with an optional path for the file of bad rows.
    ''' </summary>
    Private Shared Function FnUi(ByVal objOM As Object, ByVal StrXml As String, ByVal StrCtrl As String, Optional ByVal StrFile As String = "") As String()
        Return CType(objOM.FnCallFrmUIEvent(StrXml, StrCtrl, "Click", StrFile), String())
    End Function

    ''' <summary>View: the status, then the lines it wrote to the file of bad rows.</summary>
    Private Shared Function FnView(ByVal objOM As Object, ByVal StrXml As String) As String()
        ' A fresh temp file receives the bad rows. The result {"-1"} therefore means a passing
        ' view that wrote no lines.
        Dim StrFile As String = IO.Path.GetTempFileName
        Return {FnUi(objOM, StrXml, "BTNBtnView", StrFile)(0)}.Concat(IO.File.ReadAllLines(StrFile)).ToArray
    End Function

    ''' <summary>The batch uploaded by MAKER (none for no rows), refused to MAKER (whose key is then ended) and approved by CHECKER: the approval's message codes.</summary>
    Private Shared Function FnUploadApprove(ByVal objNew As Func(Of Object), ByVal StrMnu As String, ByVal StrPurpose As String, ByVal StrFile As String, ByVal StrRows As String) As String
        ' Rows are uploaded only when given, so a test that uploaded earlier passes "". MAKER's
        ' own approval must give P010. Then the connection held under MAKER's key (user, screen id
        ' S_UP12 and run value) is closed before CHECKER approves.
        If StrRows <> "" Then FnUi(objNew(), FnUpReq(StrMnu, StrPurpose, StrFile, StrRows, "U", "MAKER"), "BTNBtnUpload")
        Assert.Equal("P010", FnMsgCodes(objNew().FnSetToDB(FnUpReq(StrMnu, StrPurpose, StrFile, "", "A", "MAKER"), False)(1)))
        Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("MAKERS_UP12" & StrRun)
        Return FnMsgCodes(objNew().FnSetToDB(FnUpReq(StrMnu, StrPurpose, StrFile, "", "A", "CHECKER"), False)(1))
    End Function

    ''' <summary>The rows posted to the table from the file, made by MAKER and approved by CHECKER.</summary>
    Private Shared Function FnPosted(ByVal StrTbl As String, ByVal StrFile As String) As Long
        ' Detail rows are joined to their header by BatchNo. A row counts only when the header
        ' carries this run's file name, was created by MAKER and was approved by CHECKER.
        Return CLng(FnSql("SELECT count(*) FROM """ & StrTbl & """ d JOIN ""SAM_tUpldHdr"" h USING (""BatchNo"") WHERE h.""FileName"" = $1 AND h.""CrtdBy"" = 'MAKER' AND h.""ApprvdBy"" = 'CHECKER'", StrFile & StrRun))
    End Function

    Private Shared Function FnPending(ByVal StrTblVal As String) As Long
        ' As the tests query it, TblVal is "purpose|file" for NACH and future marking, and the
        ' file name alone for the other screens.
        Return CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrTblVal & StrRun))
    End Function

    <Fact>
    Public Sub NachUploadIsFetchedPendingAndPostedOnApproval()
        ' Two NACH rows are uploaded, and the pending key is read under "NACH|n" plus the run.
        ' CHECKER's fetch by that key shows the rows with status U.
        FnUi(New OM_NachUpload(), FnUpReq("M_NACH", "NACH", "n", FnRows("Umrn", "Amount", "U1" & StrRun, "U2" & StrRun), "U", "MAKER"), "BTNBtnUpload")
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "NACH|n" & StrRun))
        Dim StrRet() As String = New OM_NachUpload().FnFetchFrmDB(FnUpReq("M_NACH", "NACH", "n", "", "U", "CHECKER", StrPKID))
        Assert.Contains("<Umrn>U2" & StrRun & "</Umrn>", StrRet(1))
        Assert.Contains("<evRecStatus>U</evRecStatus>", StrRet(1))
        ' No rows are passed, so the batch already uploaded is the one approved. It gives P023,
        ' posts two rows and leaves nothing pending.
        Assert.Equal("P023", FnUploadApprove(Function() New OM_NachUpload(), "M_NACH", "NACH", "n", ""))
        Assert.Equal(2L, FnPosted("SAM_tNachUpldDtl", "n"))
        Assert.Equal(0L, FnPending("NACH|n"))
    End Sub

    <Fact>
    Public Sub NachViewRefusesAWrongValueDateAndAPostedOrRepeatedUmrn()
        ' A value date that differs from the business date gives V002 on view.
        Assert.Equal("V002", FnMsgCodes(FnUi(New OM_NachUpload(), FnUpReq("M_NACH", "NACH", "v", FnRows("Umrn", "Amount", "V1"), "U", "MAKER", "", "2027-01-01"), "BTNBtnView", IO.Path.GetTempFileName)(1)))
        ' V1 is posted under file "v". Viewing the same Umrn under file "v2" gives "0" and V002
        ' and writes its key with row 1, while the returned XML still holds the row.
        FnUploadApprove(Function() New OM_NachUpload(), "M_NACH", "NACH", "v", FnRows("Umrn", "Amount", "V1" & StrRun))
        Dim StrFile As String = IO.Path.GetTempFileName
        Dim StrRet() As String = FnUi(New OM_NachUpload(), FnUpReq("M_NACH", "NACH", "v2", FnRows("Umrn", "Amount", "V1" & StrRun), "U", "MAKER"), "BTNBtnView", StrFile)
        Assert.Equal({"0", "V002", "Umrn:V1" & StrRun & "|Row Number:1"}, {StrRet(0), FnMsgCodes(StrRet(1))}.Concat(IO.File.ReadAllLines(StrFile)))
        Assert.Contains("<Umrn>V1" & StrRun & "</Umrn>", StrRet(1))
        ' A Umrn repeated within one file is written at its second occurrence, row 2. A single new
        ' Umrn passes with no lines.
        Assert.Equal({"0", "Umrn:V2" & StrRun & "|Row Number:2"}, FnView(New OM_NachUpload(), FnUpReq("M_NACH", "NACH", "v2", FnRows("Umrn", "Amount", "V2" & StrRun, "V2" & StrRun), "U", "MAKER")))
        Assert.Equal({"-1"}, FnView(New OM_NachUpload(), FnUpReq("M_NACH", "NACH", "v2", FnRows("Umrn", "Amount", "V2" & StrRun), "U", "MAKER")))
    End Sub

    <Fact>
    Public Sub NachRejectDropsThePendingBatch()
        ' CHECKER's reject gives "-1" and P004 and drops the pending batch unposted. A second
        ' reject finds nothing and gives "0" and V082.
        FnUi(New OM_NachUpload(), FnUpReq("M_NACH", "NACH", "r", FnRows("Umrn", "Amount", "R1" & StrRun), "U", "MAKER"), "BTNBtnUpload")
        Dim StrRet() As String = New OM_NachUpload().FnSetToDB(FnUpReq("M_NACH", "NACH", "r", "", "R", "CHECKER"), False)
        Assert.Equal({"-1", "P004"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(0L, FnPending("NACH|r"))
        Assert.Equal(0L, FnPosted("SAM_tNachUpldDtl", "r"))
        StrRet = New OM_NachUpload().FnSetToDB(FnUpReq("M_NACH", "NACH", "r", "", "R", "CHECKER"), False)
        Assert.Equal({"0", "V082"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub FAAndNHBPostOnApprovalAndCountPostedFiles()
        ' For FA, two rows post. FnValidationFilepath gives 1 for a posted file name and 0 for an
        ' unknown one.
        Assert.Equal("P023", FnUploadApprove(Function() New OM_FAUpload(), "M_FAUPLD", "FA", "fa", FnRows("AssetId", "Amount", "FA1", "FA2")))
        Assert.Equal(2L, FnPosted("SAM_tFAUpldDtl", "fa"))
        Assert.Equal({"1", "0"}, {CStr(New OM_FAUpload().FnValidationFilepath("fa" & StrRun)), CStr(New OM_FAUpload().FnValidationFilepath("none" & StrRun))})
        ' An unparsable value date gives V002 even with no rows.
        Assert.Equal("V002", FnMsgCodes(FnUi(New OM_FAUpload(), FnUpReq("M_FAUPLD", "FA", "fa", "", "U", "MAKER", "", "no date"), "BTNBtnView", IO.Path.GetTempFileName)(1)))
        ' NHB rows use Acctid and ClaimAmt, and one row posts.
        Assert.Equal("P023", FnUploadApprove(Function() New OM_NHBClaim(), "M_NHBCLM", "NHB", "nhb", FnRows("Acctid", "ClaimAmt", "H1")))
        Assert.Equal(1L, FnPosted("SAM_tNHBClaimUpldDtl", "nhb"))
        Assert.Equal("1", CStr(New OM_NHBClaim().FnValidationFilepath("nhb" & StrRun)))
    End Sub

    <Fact>
    Public Sub LSWantViewWritesBadRowsAndPostedFilesCountByBranch()
        ' Row 1 is good, row 2 has an empty Acctid and row 3 lacks an amount. The file lists rows
        ' 2 and 3 with their key values, and the status is "0".
        Assert.Equal({"0", "Acctid:|Row Number:2", "Acctid:L3|Row Number:3"}, FnView(New OM_LSWant(), FnUpReq("M_LSWANT", "LSWANT", "ls", FnRows("Acctid", "Amount", "L1", "") & FnRows("Acctid", "", "L3"), "U", "MAKER")))
        Assert.Equal("P023", FnUploadApprove(Function() New OM_LSWant(), "M_LSWANT", "LSWANT", "ls", FnRows("Acctid", "Amount", "L1", "L2")))
        Assert.Equal(2L, FnPosted("SAM_tLSWantUpldDtl", "ls"))
        ' The LSWant check also takes a branch: 1 for BR01, where the rows posted, and 0 for BR02.
        Assert.Equal({"1", "0"}, {CStr(New OM_LSWant().FnValidationFilepath("ls" & StrRun, "BR01")), CStr(New OM_LSWant().FnValidationFilepath("ls" & StrRun, "BR02"))})
    End Sub

    <Fact>
    Public Sub HighEduAndMicrKeepTheirBatchUnderTheFileNameAndPostIt()
        ' A HighEdu row without an amount is bad. Approval here gives P003, not P023. The repeated
        ' GL1 still posts two rows, and nothing stays pending under "he".
        Assert.Equal({"0", "GLHeadId:GL9|Row Number:1"}, FnView(New OM_HighEdu(), FnUpReq("M_HIGHEDU", "HIGHEDU", "he", FnRows("GLHeadId", "", "GL9"), "U", "MAKER")))
        Assert.Equal("P003", FnUploadApprove(Function() New OM_HighEdu(), "M_HIGHEDU", "HIGHEDU", "he", FnRows("GLHeadId", "Amount", "GL1", "GL1")))
        Assert.Equal({2L, 0L}, {FnPosted("SAM_tHighEduUpldDtl", "he"), FnPending("he")})
        ' The MICR view passes before the upload. The same request viewed after the upload gives
        ' "0" and a line with key 0 and row 0. Approving the pending batch posts one row, and the
        ' header keeps TotDrAmt 15 from the request.
        Dim StrReq As String = FnUpReq("M_MICR", "MICR", "mi", FnRows("GLHeadId", "Amount", "GL5"), "U", "MAKER")
        Assert.Equal({"-1"}, FnView(New OM_Micrupload(), StrReq))
        FnUi(New OM_Micrupload(), StrReq, "BTNBtnUpload")
        Assert.Equal({"0", "GLHeadId:0|Row Number:0"}, FnView(New OM_Micrupload(), StrReq))
        Assert.Equal("P003", FnUploadApprove(Function() New OM_Micrupload(), "M_MICR", "MICR", "mi", ""))
        Assert.Equal(1L, FnPosted("SAM_tMicrUpldDtl", "mi"))
        Assert.Equal("15", CStr(FnSql("SELECT ""TotDrAmt"" FROM ""SAM_tUpldHdr"" WHERE ""FileName"" = $1", "mi" & StrRun)))
    End Sub

    <Fact>
    Public Sub ApprovalPostsTheBatchOfItsOwnMenuWhereTwoScreensShareAFileName()
        ' EduCess uploads under "sh" with an empty purpose. HighEdu's approval then posts only its
        ' own two rows, and the EduCess entry stays pending under "sh".
        FnUi(New OM_EduCess(), FnUpReq("M_EDUCESS", "", "sh", FnRows("GLHeadId", "Amount", "GL100"), "U", "MAKER"), "BTNBtnUpload")
        Assert.Equal("P003", FnUploadApprove(Function() New OM_HighEdu(), "M_HIGHEDU", "HIGHEDU", "sh", FnRows("GLHeadId", "Amount", "GL1", "GL2")))
        Assert.Equal({2L, 1L}, {FnPosted("SAM_tHighEduUpldDtl", "sh"), FnPending("sh")})
    End Sub

    <Fact>
    Public Sub FAAndNHBViewPassGoodRowsAndWriteBadOnes()
        ' Two distinct assets pass. An empty AssetId in row 2 is written out.
        Assert.Equal({"-1"}, FnView(New OM_FAUpload(), FnUpReq("M_FAUPLD", "FA", "fav", FnRows("AssetId", "Amount", "FA1", "FA2"), "U", "MAKER")))
        Assert.Equal({"0", "AssetId:|Row Number:2"}, FnView(New OM_FAUpload(), FnUpReq("M_FAUPLD", "FA", "fav", FnRows("AssetId", "Amount", "FA1", ""), "U", "MAKER")))
        ' An NHB row without ClaimAmt gives "0" and V002 and is written out as row 1.
        Assert.Equal({"-1"}, FnView(New OM_NHBClaim(), FnUpReq("M_NHBCLM", "NHB", "nhbv", FnRows("Acctid", "ClaimAmt", "H1"), "U", "MAKER")))
        Dim StrFile As String = IO.Path.GetTempFileName
        Dim StrRet() As String = FnUi(New OM_NHBClaim(), FnUpReq("M_NHBCLM", "NHB", "nhbv", FnRows("Acctid", "", "H1"), "U", "MAKER"), "BTNBtnView", StrFile)
        Assert.Equal({"0", "V002", "Acctid:H1|Row Number:1"}, {StrRet(0), FnMsgCodes(StrRet(1))}.Concat(IO.File.ReadAllLines(StrFile)))
    End Sub

    <Fact>
    Public Sub FAAndNHBRejectWithNothingPendingFails()
        ' With nothing pending, reject gives "0" and V082 for both NHB and FA.
        Dim StrRet() As String = New OM_NHBClaim().FnSetToDB(FnUpReq("M_NHBCLM", "NHB", "nhbr", "", "R", "CHECKER"), False)
        Assert.Equal({"0", "V082"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        StrRet = New OM_FAUpload().FnSetToDB(FnUpReq("M_FAUPLD", "FA", "far", "", "R", "CHECKER"), False)
        Assert.Equal({"0", "V082"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub FutureMarkingDirectMenuExportViewAndApproval()
        ' Under menu FUTMRK with a run-unique purpose, MAKER's upload and then an N save give
        ' P020. FnExport for that purpose and menu returns "-1" and the uploaded rows.
        FnUi(New OM_FutureMarkingUpld(), FnUpReq("FUTMRK", "FUTMRK" & StrRun, "fd", FnRows("Acctid", "MarkAmt", "S3"), "U", "MAKER"), "BTNBtnUpload")
        Assert.Equal("P020", FnMsgCodes(New OM_FutureMarkingUpld().FnSetToDB(FnUpReq("FUTMRK", "FUTMRK" & StrRun, "fd", "", "N", "MAKER"), False)(1)))
        Dim StrRet() As String = New OM_FutureMarkingUpld().FnExport("", "FUTMRK" & StrRun, "FUTMRK")
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<Acctid>S3</Acctid>", StrRet(1))
        ' A bad future-marking row is written as a Message line naming the account and row, not in
        ' key:row form.
        Assert.Equal({"0", "Message:Invalid Acctid S9 (row 1)"}, FnView(New OM_FutureMarkingUpld(), FnUpReq("M_FUTMRK", "FUTMRK", "fm", FnRows("Acctid", "", "S9"), "U", "MAKER")))
        Assert.Equal("P020", FnUploadApprove(Function() New OM_FutureMarkingUpld(), "M_FUTMRK", "FUTMRK", "fm", FnRows("Acctid", "MarkAmt", "S1", "S2")))
        Assert.Equal(2L, FnPosted("SAM_tFutMrkUpldDtl", "fm"))
    End Sub

    <Fact>
    Public Sub TwoApprovalsKeepTheFirstAndTheSecondPostsTheBatch()
        ' The menu needs two approval levels. For each of the eight screens, FIRST's approval
        ' gives P003 and FIRST's connection is closed; CHECKER's approval must then post exactly
        ' one row.
        Dim StrMnu As String = "M_TWO" & StrRun
        Dim LstPosted As New List(Of Long)
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"", ""MnuName"", ""ApprvLvls"", ""IsHistory"") VALUES ($1, 'Two approvals', 2, 'N') ON CONFLICT DO NOTHING", StrMnu)
        For Each objCase In {(FnOM:=CType(Function() New OM_NachUpload(), Func(Of Object)), StrPur:="NACH", StrRows:=FnRows("Umrn", "Amount", "T1" & StrRun), StrTbl:="SAM_tNachUpldDtl"),
                             (Function() New OM_FAUpload(), "FA", FnRows("AssetId", "Amount", "T1"), "SAM_tFAUpldDtl"), (Function() New OM_NHBClaim(), "NHB", FnRows("Acctid", "ClaimAmt", "T1"), "SAM_tNHBClaimUpldDtl"),
                             (Function() New OM_LSWant(), "LSWANT", FnRows("Acctid", "Amount", "T1"), "SAM_tLSWantUpldDtl"), (Function() New OM_HighEdu(), "HIGHEDU", FnRows("GLHeadId", "Amount", "GL1"), "SAM_tHighEduUpldDtl"),
                             (Function() New OM_Micrupload(), "MICR", FnRows("GLHeadId", "Amount", "GL5"), "SAM_tMicrUpldDtl"), (Function() New OM_EduCess(), "", FnRows("GLHeadId", "Amount", "GL100"), "SAM_tCessUpldDtl"),
                             (Function() New OM_FutureMarkingUpld(), "FUTMRK", FnRows("Acctid", "MarkAmt", "S1"), "SAM_tFutMrkUpldDtl")}
            ' Each screen gets a file name from its table, so the eight batches stay apart.
            Dim StrFile As String = "two" & objCase.StrTbl
            FnUi(objCase.FnOM(), FnUpReq(StrMnu, objCase.StrPur, StrFile, objCase.StrRows, "U", "MAKER"), "BTNBtnUpload")
            Assert.Equal("P003", FnMsgCodes(objCase.FnOM().FnSetToDB(FnUpReq(StrMnu, objCase.StrPur, StrFile, "", "A", "FIRST"), False)(1)))
            Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("FIRSTS_UP12" & StrRun)
            objCase.FnOM().FnSetToDB(FnUpReq(StrMnu, objCase.StrPur, StrFile, "", "A", "CHECKER"), False)
            LstPosted.Add(FnPosted(objCase.StrTbl, StrFile))
        Next
        Assert.Equal({1L, 1L, 1L, 1L, 1L, 1L, 1L, 1L}, LstPosted)
    End Sub

    <Fact>
    Public Sub FutureMarkingApprovalOfABatchThatPostsNothingFailsAndKeepsItPending()
        ' A batch uploaded without rows, when approved, gives "0" and V082 and stays pending under
        ' "FUTMRK|fe".
        FnUi(New OM_FutureMarkingUpld(), FnUpReq("M_FUTMRK", "FUTMRK", "fe", "", "U", "MAKER"), "BTNBtnUpload")
        Dim StrRet() As String = New OM_FutureMarkingUpld().FnSetToDB(FnUpReq("M_FUTMRK", "FUTMRK", "fe", "", "A", "CHECKER"), False)
        Assert.Equal({"0", "V082"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(1L, FnPending("FUTMRK|fe"))
    End Sub

    <Fact>
    Public Sub MicrFetchFindsThePendingBatchByItsFileNameNotThePath()
        FnUi(New OM_Micrupload(), FnUpReq("M_MICR", "MICR", "mf", FnRows("GLHeadId", "Amount", "GL5"), "U", "MAKER"), "BTNBtnUpload")
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "mf" & StrRun))
        ' FilePath becomes a full path with folder and extension while DPurpose keeps the bare
        ' name. The fetch by pending key still shows status U.
        Dim StrReq As String = FnUpReq("M_MICR", "MICR", "mf", "", "U", "CHECKER", StrPKID).Replace("<FilePath>mf" & StrRun, "<FilePath>C:\upload\mf" & StrRun & ".txt")
        Assert.Contains("<evRecStatus>U</evRecStatus>", New OM_Micrupload().FnFetchFrmDB(StrReq)(1))
    End Sub
End Class
