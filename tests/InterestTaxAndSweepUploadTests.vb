Imports WELNONO.OM_SysAdmin
''' <summary>The upload screens of rates of interest, reconciliation, refinance, service tax, sweeps, TDS, take-overs, bulk and data, each call as the start makes it.</summary>
Public Class InterestTaxAndSweepUploadTests
    ''' <summary>
    ''' A screen: its handler, menu, upload purpose, whether its pending key is Purpose|DPurpose (else
    ''' DPurpose alone), two good rows, rows its View reports, the lines it writes for them, and the
    ''' table approval posts to.
    ''' </summary>
    Private Shared Function FnScreen(ByVal StrName As String) As Object()
        ' Each array holds, by index: 0 the handler, 1 the menu, 2 the purpose, 3 whether the
        ' pending key is Purpose|DPurpose, 4 the good rows, 5 the rows View refuses, 6 the lines
        ' View writes, and 7 the detail table.
        Select Case StrName
            Case "ROI"
                ' ROI refuses a rate of 725 and an empty consumer code. Each line pairs the
                ' consumer code with the row number, so the empty code leaves nothing after its
                ' colon.
                Return {New OM_ROIUpload(), "M_ROIUPLD", "ROIREV", True, FnRow("RowNumber", "1", "Consumercode", "C1", "IntRate", "7.25") & FnRow("RowNumber", "2", "Consumercode", "C2", "IntRate", "8"),
                        FnRow("RowNumber", "1", "Consumercode", "C1", "IntRate", "725") & FnRow("RowNumber", "2", "Consumercode", "", "IntRate", "8"), New String() {"Consumer Code:C1|Row Number:1", "Consumer Code:|Row Number:2"}, "SAM_tROIUpldDtl"}
            Case "REFIN"
                ' REFIN's refused rows repeat Pk_Id P1, and both of its lines show P1 as both
                ' consumer code and row number.
                Return {New OM_RefinUpload(), "M_REFINUPLD", "REFINCLM", True, FnRow("Pk_Id", "P1", "AcctId", "LN1", "Amount", "100") & FnRow("Pk_Id", "P2", "AcctId", "LN2", "Amount", "50"),
                        FnRow("Pk_Id", "P1", "AcctId", "LN1", "Amount", "100") & FnRow("Pk_Id", "P1", "AcctId", "LN2", "Amount", "50"), New String() {"Consumer Code:P1|Row Number:P1", "Consumer Code:P1|Row Number:P1"}, "SAM_tRefinUpldDtl"}
            Case "TKOVR"
                ' TKOVR refuses an empty FromBank on row 1 and an amount of 0 on row 2.
                Return {New OM_TakeOver_Bulk(), "M_TKOVRUPLD", "TKOVRLOAN", True, FnRow("RowNumber", "1", "Acctid", "HL1", "FromBank", "ABC", "Amount", "900") & FnRow("RowNumber", "2", "Acctid", "HL2", "FromBank", "ABC", "Amount", "100"),
                        FnRow("RowNumber", "1", "Acctid", "HL1", "FromBank", "", "Amount", "900") & FnRow("RowNumber", "2", "Acctid", "HL2", "FromBank", "ABC", "Amount", "0"), New String() {"Acctid:HL1|Row Number:1", "Acctid:HL2|Row Number:2"}, "SAM_tTakeOverUpldDtl"}
            Case "RECON"
                ' RECON has one refused row with the unknown branch NOBR. Its line reports the
                ' transaction date and the branch under the label "Brid ", spelled with its
                ' trailing space.
                Return {New OM_ReconUpload_Add(), "M_RECONUPLD", "BNKSTMT", True, FnRow("TransactionDt", "2026-12-09", "BrID", "BR01", "RefNo", "Q1", "DrCr", "D", "Amount", "10") & FnRow("TransactionDt", "2026-12-10", "BrID", "BR01", "RefNo", "Q2", "DrCr", "C", "Amount", "20"),
                        FnRow("TransactionDt", "2026-12-09", "BrID", "NOBR", "RefNo", "Q1", "DrCr", "D", "Amount", "10"), New String() {"TransactionDt:2026-12-09|Brid :NOBR"}, "SAM_tReconUpldDtl"}
            Case "STAX"
                ' STAX keys its pending copy by DPurpose alone. Its good rows are one credit and
                ' one debit of 15, which match FnUpReq's fixed totals. It refuses an empty GL head
                ' and a DrCr of X.
                Return {New OM_ServiceTax(), "M_STAXUPLD", "STAXMON", False, FnRow("RowNumber", "1", "GLHeadId", "GL21", "DrCr", "C", "Amount", "15") & FnRow("RowNumber", "2", "GLHeadId", "GL10", "DrCr", "D", "Amount", "15"),
                        FnRow("RowNumber", "1", "GLHeadId", "", "DrCr", "C", "Amount", "15") & FnRow("RowNumber", "2", "GLHeadId", "GL10", "DrCr", "X", "Amount", "15"), New String() {"GLHeadId:|Row Number:1", "GLHeadId:GL10|Row Number:2"}, "SAM_tSTaxUpldDtl"}
            Case "TDSDEP"
                ' TDSDEP refuses an empty account and a negative TDS amount.
                Return {New OM_TDSDeposit(), "M_TDSDEPUPLD", "TDSQTR", False, FnRow("RowNumber", "1", "GLHeadId", "GL30", "AcctId", "FD1", "TDSAmt", "15") & FnRow("RowNumber", "2", "GLHeadId", "GL30", "AcctId", "FD2", "TDSAmt", "15"),
                        FnRow("RowNumber", "1", "GLHeadId", "GL30", "AcctId", "", "TDSAmt", "15") & FnRow("RowNumber", "2", "GLHeadId", "GL30", "AcctId", "FD2", "TDSAmt", "-1"), New String() {"GLHeadId:GL30|Row Number:1", "GLHeadId:GL30|Row Number:2"}, "SAM_tTDSDepUpldDtl"}
            Case "TDSOTH"
                ' TDSOTH refuses a party name of a single space and a TDS amount that is not a
                ' number.
                Return {New OM_TDSOthers(), "M_TDSOTHUPLD", "TDSCONTR", False, FnRow("RowNumber", "1", "GLHeadId", "GL31", "PartyName", "Ravi", "TDSAmt", "15") & FnRow("RowNumber", "2", "GLHeadId", "GL31", "PartyName", "Sun", "TDSAmt", "15"),
                        FnRow("RowNumber", "1", "GLHeadId", "GL31", "PartyName", " ", "TDSAmt", "15") & FnRow("RowNumber", "2", "GLHeadId", "GL31", "PartyName", "Sun", "TDSAmt", "abc"), New String() {"GLHeadId:GL31|Row Number:1", "GLHeadId:GL31|Row Number:2"}, "SAM_tTDSOthUpldDtl"}
            Case Else
                ' Case Else serves "SWEEP". A sweep type of X on row 1 is refused, and only that
                ' row appears in the View output.
                Return {New OM_SweepInOut(), "M_SWEEPUPLD", "SWEEPDAY", False, FnRow("RowNumber", "1", "GLHeadId", "GL40", "AcctId", "SB1", "SweepType", "O", "Amount", "20") & FnRow("RowNumber", "2", "GLHeadId", "GL40", "AcctId", "SB2", "SweepType", "I", "Amount", "10"),
                        FnRow("RowNumber", "1", "GLHeadId", "GL40", "AcctId", "SB1", "SweepType", "X", "Amount", "20") & FnRow("RowNumber", "2", "GLHeadId", "GL40", "AcctId", "SB2", "SweepType", "I", "Amount", "10"), New String() {"GLHeadId:GL40|Row Number:1"}, "SAM_tSweepUpldDtl"}
        End Select
    End Function

    ''' <summary>One row of the screen XML table SAM_tBrMst from column, value pairs.</summary>
    Private Shared Function FnRow(ByVal ParamArray StrCells() As String) As String
        ' Turns the cells into pairs by integer division, so an odd last cell is dropped, and
        ' writes each pair as an element without escaping. For example, FnRow("A","1","B","2")
        ' gives "<SAM_tBrMst><A>1</A><B>2</B></SAM_tBrMst>".
        Return "<SAM_tBrMst>" & String.Concat(Enumerable.Range(0, StrCells.Length \ 2).Select(Function(IntI) "<" & StrCells(2 * IntI) & ">" & StrCells(2 * IntI + 1) & "</" & StrCells(2 * IntI) & ">")) & "</SAM_tBrMst>"
    End Function

    ''' <summary>A request: the SAM_tPurpose row (DPurpose from FnDPurpose; totals of two rows of 15 and 15), the rows, and the entity variables.</summary>
    Private Shared Function FnUpReq(ByVal objScr() As Object, ByVal StrDPurpose As String, ByVal StrRows As String, ByVal StrTag As String, ByVal StrUsr As String, Optional ByVal StrPKID As String = "", Optional ByVal StrValueDt As String = "2026-12-14") As String
        ' Totals are always 2 rows, 30 in all and 15 on the debit side, whatever rows are sent.
        ' Rows that do not add up to them test the totals check.
        Return FnReq("<SAM_tPurpose><Purpose>" & objScr(2) & "</Purpose><DPurpose>" & FnDPurpose(objScr, StrDPurpose) & "</DPurpose><Valuedt>" & StrValueDt & "</Valuedt><Totrows>2</Totrows><Totamt>30</Totamt><TotDrAmt>15</TotDrAmt><FilePath>up.csv</FilePath></SAM_tPurpose>" &
                     StrRows & "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evScrId", "S13", "evUsrBrwLang", "en-US", "evOprtnTag", StrTag, "evMnuId", objScr(1), "evBusnsDt", "2026-12-14", "evDateTime", StrRun, "evBrId", "BR01")
    End Function

    ''' <summary>The batch's DPurpose: the tag given, the screen's purpose and the run.</summary>
    Private Shared Function FnDPurpose(ByVal objScr() As Object, ByVal StrTag As String) As String
        ' For example, tag "a" on ROI gives "a" & "ROIREV" & StrRun. The same string is the
        ' FileName that the posting queries look for in SAM_tUpldHdr.
        Return StrTag & objScr(2) & StrRun
    End Function

    ''' <summary>The key of the batch's pending copy.</summary>
    Private Shared Function FnKey(ByVal objScr() As Object, ByVal StrTag As String) As String
        ' ROI gives "ROIREV|" before the DPurpose, while STAX, whose flag is False, uses the
        ' DPurpose alone.
        Return If(CBool(objScr(3)), objScr(2) & "|", "") & FnDPurpose(objScr, StrTag)
    End Function

    Private Shared Function FnUi(ByVal objScr() As Object, ByVal StrXml As String, ByVal StrCtrl As String, Optional ByVal StrFile As String = "") As String()
        ' The handler is an Object, so the call binds late. StrFile is the file into which View
        ' writes the lines of refused rows.
        Return CType(objScr(0).FnCallFrmUIEvent(StrXml, StrCtrl, "Click", StrFile), String())
    End Function

    Private Shared Function FnPending(ByVal StrTblVal As String) As Long
        Return CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrTblVal))
    End Function

    ''' <summary>Ends the user's key, as the start's process ends there.</summary>
    Private Shared Sub FnEndKey(ByVal StrUsr As String)
        ' The key is built from the user id, screen id S13 and the run value that the requests
        ' carry. This is the same shape that the two-level test expects to find closed.
        Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection(StrUsr & "S13" & StrRun)
    End Sub

    <Theory>
    <InlineData("ROI")> <InlineData("REFIN")> <InlineData("TKOVR")> <InlineData("RECON")> <InlineData("STAX")> <InlineData("TDSDEP")> <InlineData("TDSOTH")> <InlineData("SWEEP")>
    Public Sub UploadWaitsForASecondUserWhoPostsTheRows(ByVal StrName As String)
        Dim objScr() As Object = FnScreen(StrName)
        ' Uploading good rows returns "-1" and leaves a pending copy under FnKey.
        Assert.Equal("-1", FnUi(objScr, FnUpReq(objScr, "a", objScr(4), "", "MAKER"), "BTNBtnUpload")(0))
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", FnKey(objScr, "a")))
        ' The CHECKER fetches the pending copy by its PKID and gets back the start of the uploaded
        ' rows.
        Assert.Contains(objScr(4).Substring(0, 40), objScr(0).FnFetchFrmDB(FnUpReq(objScr, "a", "", "U", "CHECKER", StrPKID))(1))
        ' The maker approving their own batch gets P010.
        Assert.Equal("P010", FnMsgCodes(objScr(0).FnSetToDB(FnUpReq(objScr, "a", "", "A", "MAKER"), False)(1)))
        ' Closes the maker's key, so the checker's approval starts with no connection left open
        ' under it.
        FnEndKey("MAKER")
        Dim StrRet() As String = objScr(0).FnSetToDB(FnUpReq(objScr, "a", "", "A", "CHECKER"), False)
        Assert.Equal("-1", StrRet(0))
        ' Both rows are posted to the screen's detail table and joined to a header. That header
        ' carries the batch's file name, MAKER as creator and CHECKER as approver.
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM """ & objScr(7) & """ JOIN ""SAM_tUpldHdr"" USING (""BatchNo"") WHERE ""FileName"" = $1 AND ""CrtdBy"" = 'MAKER' AND ""ApprvdBy"" = 'CHECKER'", FnDPurpose(objScr, "a"))))
        ' Posting removes the pending copy.
        Assert.Equal(0L, FnPending(FnKey(objScr, "a")))
    End Sub

    <Theory>
    <InlineData("ROI")> <InlineData("REFIN")> <InlineData("TKOVR")> <InlineData("STAX")> <InlineData("TDSDEP")> <InlineData("TDSOTH")> <InlineData("SWEEP")>
    Public Sub OnAMenuOfTwoLevelsTheFirstApprovalIsKeptAndEndsItsTransaction(ByVal StrName As String)
        Dim objScr() As Object = FnScreen(StrName)
        ' Gives each screen its own menu for each run, so the two-level setting reaches only this
        ' test.
        objScr(1) = "M2L" & StrName & StrRun
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"", ""ApprvLvls"") VALUES ($1, 2)", objScr(1))
        FnUi(objScr, FnUpReq(objScr, "l", objScr(4), "", "MAKER"), "BTNBtnUpload")
        Dim StrRet() As String = objScr(0).FnSetToDB(FnUpReq(objScr, "l", "", "A", "CHECKER"), False)
        ' The first approval returns "2" with P003 and posts nothing yet.
        Assert.Equal({"2", "P003"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' Closing the checker's key afterwards reports False, because the first approval already
        ' closed it.
        Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("CHECKERS13" & StrRun))
        ' A second checker's approval returns "-1" and posts the rows under CHECKER2.
        Assert.Equal("-1", CStr(objScr(0).FnSetToDB(FnUpReq(objScr, "l", "", "A", "CHECKER2"), False)(0)))
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM """ & objScr(7) & """ JOIN ""SAM_tUpldHdr"" USING (""BatchNo"") WHERE ""FileName"" = $1 AND ""ApprvdBy"" = 'CHECKER2'", FnDPurpose(objScr, "l"))))
    End Sub

    <Theory>
    <InlineData("ROI")> <InlineData("REFIN")> <InlineData("TKOVR")> <InlineData("RECON")> <InlineData("STAX")> <InlineData("TDSDEP")> <InlineData("TDSOTH")> <InlineData("SWEEP")>
    Public Sub ViewWritesTheRowsItsChecksRefuse(ByVal StrName As String)
        Dim objScr() As Object = FnScreen(StrName)
        Dim StrFile As String = IO.Path.GetTempFileName
        ' The refused rows return V002.
        Dim StrRet() As String = FnUi(objScr, FnUpReq(objScr, "v", objScr(5), "", "MAKER"), "BTNBtnView", StrFile)
        Assert.Equal("V002", FnMsgCodes(StrRet(1)))
        ' The file then holds exactly the screen's expected lines, one for each reported row.
        Assert.Equal(CType(objScr(6), String()), IO.File.ReadAllLines(StrFile))
        StrRet = FnUi(objScr, FnUpReq(objScr, "v", objScr(4), "", "MAKER"), "BTNBtnView", StrFile)
        ' Good rows pass View with status "-1" and no message.
        Assert.Equal({"-1", ""}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Theory>
    <InlineData("ROI", "2026-12-13")> <InlineData("REFIN", "2026-11-30")> <InlineData("TKOVR", "2026-12-15")> <InlineData("RECON", "2026-09-01")> <InlineData("ROI", "14/14/2026")>
    Public Sub ViewRefusesAValueDateTheScreenDoesNotTake(ByVal StrName As String, ByVal StrValueDt As String)
        Dim objScr() As Object = FnScreen(StrName)
        Dim StrRet() As String = FnUi(objScr, FnUpReq(objScr, "d", objScr(4), "", "MAKER", "", StrValueDt), "BTNBtnView", IO.Path.GetTempFileName)
        ' A refused value date returns status "0" and V002.
        Assert.Equal({"0", "V002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Theory>
    <InlineData("ROI")> <InlineData("TDSOTH")>
    Public Sub RejectDropsThePendingBatchAndPostsNothing(ByVal StrName As String)
        Dim objScr() As Object = FnScreen(StrName)
        FnUi(objScr, FnUpReq(objScr, "r", objScr(4), "", "MAKER"), "BTNBtnUpload")
        Dim StrRet() As String = objScr(0).FnSetToDB(FnUpReq(objScr, "r", "", "R", "CHECKER"), False)
        ' Rejection returns "-1" with P004.
        Assert.Equal({"-1", "P004"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(0L, FnPending(FnKey(objScr, "r")))
        ' Nothing is posted and no upload header is written for the batch.
        Assert.Equal(0L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUpldHdr"" WHERE ""FileName"" = $1", FnDPurpose(objScr, "r"))))
    End Sub

    <Fact>
    Public Sub ABatchWithAnAmountThatIsNoNumberIsNotPosted()
        Dim objScr() As Object = FnScreen("STAX")
        ' The amount is "1O", with a letter O. The upload itself is still accepted and waits for
        ' approval.
        FnUi(objScr, FnUpReq(objScr, "n", FnRow("RowNumber", "1", "GLHeadId", "GL21", "DrCr", "C", "Amount", "1O"), "", "MAKER"), "BTNBtnUpload")
        Dim StrRet() As String = objScr(0).FnSetToDB(FnUpReq(objScr, "n", "", "A", "CHECKER"), False)
        ' Approval refuses the batch with V082 and leaves its pending copy in place.
        Assert.Equal({"0", "V082"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(1L, FnPending(FnKey(objScr, "n")))
    End Sub

    <Fact>
    Public Sub SweepViewRefusesTotalsThatDoNotAddUpAndAnEmptyUpload()
        Dim objScr() As Object = FnScreen("SWEEP")
        Dim StrRows As String = FnRow("RowNumber", "1", "GLHeadId", "GL40", "AcctId", "SB1", "SweepType", "O", "Amount", "20")
        ' One row of 20 against the fixed totals of 2 rows and 30 gets V002.
        Assert.Equal("V002", FnMsgCodes(FnUi(objScr, FnUpReq(objScr, "t", StrRows, "", "MAKER"), "BTNBtnView", IO.Path.GetTempFileName)(1)))
        ' An upload with no rows at all returns status "0".
        Assert.Equal("0", FnUi(objScr, FnUpReq(objScr, "t", "", "", "MAKER"), "BTNBtnView", IO.Path.GetTempFileName)(0))
    End Sub

    <Fact>
    Public Sub ReconChecksEntryDatesBranchesAndSides()
        Dim objDal As New WELNONO.DAL_SysAdmin.DAL_ReconUpload_Add
        Dim StrKey As String = "K13" & StrRun
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        objtxn.FuncCreateConnection(StrKey, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
        Try
            ' The first row has a slash-separated date and branch BR01, and the second has the
            ' unknown branch NOBR. Validation returns status "0".
            Dim StrRet() As String = objDal.FnValidationchk("<DETAIL>" & FnRow("TransactionDt", "09/12/2026", "BrID", "BR01", "DrCr", "D", "Amount", "5") & FnRow("TransactionDt", "2026-12-09", "BrID", "NOBR", "DrCr", "C", "Amount", "5") & "</DETAIL>", StrKey)
            Assert.Equal("0", StrRet(0))
            ' Both rows are reported, in their order.
            Assert.Equal({"BR01", "NOBR"}, New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(StrRet(1)).Tables(0).Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("BrID"))))
        Finally
            objtxn.FuncCloseConnection(StrKey)
        End Try
    End Sub

    <Fact>
    Public Sub BulkAndDataUploadShowTheirFirstPageAndPurposes()
        ' Builds a data-upload request with an empty purpose, shared by every call below.
        Dim StrXml As String = FnReq("<SAM_tPurpose><Purpose/><DPurpose/></SAM_tPurpose>", "evUsrId", "MAKER", "evScrId", "S13", "evUsrBrwLang", "en-US", "evOprtnTag", "", "evMnuId", "M_DATAUPLD", "evBusnsDt", "2026-12-14", "evDateTime", StrRun, "evBrId", "BR01")
        ' The bulk upload's first page loads with status "-1".
        Assert.Equal("-1", New OM_BulkUpload().FnInitPage(StrXml)(0))
        ' The data upload returns its page with the request's menu id echoed in the entity
        ' variables.
        Assert.Contains("<evMnuId>M_DATAUPLD</evMnuId>", New OM_DataUpload().FnInitPage(StrXml)(1))
        ' Each list item purpose returns that screen's purposes, such as CUSTDATA, ACCTDATA and
        ' TDSQTR.
        Assert.Contains("<Purpose>CUSTDATA</Purpose>", New OM_BulkUpload().FnRtnListItem("DATAUPLD", StrXml))
        Assert.Contains("<Purpose>ACCTDATA</Purpose>", New OM_DataUpload().FnRtnListItem("DATAUPLD", StrXml))
        Assert.Contains("<Purpose>TDSQTR</Purpose>", New OM_TDSDeposit().FnRtnListItem("TDSDEPUPLD", StrXml))
    End Sub
End Class
