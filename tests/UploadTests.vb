Imports WELNONO.OM_SysAdmin
''' <summary>The upload screens of issue 11, each call as the start makes it.</summary>
Public Class UploadTests
    ''' <summary>A request of an upload screen: its SAM_tPurpose row (file name made unique to the run), the rows, and the entity variables.</summary>
    Friend Shared Function FnUpReq(ByVal StrMnu As String, ByVal StrPurpose As String, ByVal StrFile As String, ByVal StrRows As String, ByVal StrTag As String, ByVal StrUsr As String, Optional ByVal StrPKID As String = "", Optional ByVal StrValueDt As String = "2026-12-14") As String
        Return FnReq("<SAM_tPurpose><Purpose>" & StrPurpose & "</Purpose><Valuedt>" & StrValueDt & "</Valuedt><Totrows>2</Totrows><Totamt>30</Totamt><TotDrAmt>30</TotDrAmt><CreditGL>GL1</CreditGL><DebitGL>GL2</DebitGL>" &
                     "<DPurpose>" & StrFile & StrRun & "</DPurpose><FilePath>" & StrFile & StrRun & "</FilePath></SAM_tPurpose>" & StrRows & "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evScrId", "S_UP", "evUsrBrwLang", "en-US", "evOprtnTag", StrTag, "evMnuId", StrMnu, "evBusnsDt", "2026-12-14", "evDateTime", StrRun, "evBrId", "BR01")
    End Function

    ''' <summary>Rows of the screen XML table SAM_tBrMst, one a key: the key column, and an amount column where one is named.</summary>
    Friend Shared Function FnRows(ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal ParamArray StrKeys() As String) As String
        Return String.Concat(StrKeys.Select(Function(StrKey) "<SAM_tBrMst><" & StrKeyCol & ">" & StrKey & "</" & StrKeyCol & ">" & If(StrAmtCol = "", "", "<" & StrAmtCol & ">15</" & StrAmtCol & ">") & "</SAM_tBrMst>"))
    End Function

    ''' <summary>A button of an upload screen (View writes its bad rows to the file given).</summary>
    Friend Shared Function FnUi(ByVal objOM As Object, ByVal StrXml As String, ByVal StrCtrl As String, Optional ByVal StrFile As String = "") As String()
        Return CType(objOM.FnCallFrmUIEvent(StrXml, StrCtrl, "Click", StrFile), String())
    End Function

    ''' <summary>
    ''' A refused approval leaves its transaction open on the user's key (the handlers commit or roll
    ''' back only after a posting), holding the pending row's lock; the start's process ends there.
    ''' </summary>
    Friend Shared Sub FnEndKey(ByVal StrUsr As String)
        Call New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection(StrUsr & "S_UP" & StrRun)
    End Sub

    Friend Shared Function FnPending(ByVal StrTblVal As String) As Long
        Return CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrTblVal & StrRun))
    End Function

    <Fact>
    Public Sub BRSViewReportsBadRowsAndAWrongValueDate()
        Dim StrFile As String = IO.Path.GetTempFileName
        Dim StrRet() As String = FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "v", FnRows("REF_CHQ_NO", "Amount", "C1" & StrRun, "C1" & StrRun, ""), "U", "MAKER"), "BTNBtnView", StrFile)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal({"Cheque No:C1" & StrRun & "|Row Number:2", "Cheque No:|Row Number:3"}, IO.File.ReadAllLines(StrFile))
        StrRet = FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "v", FnRows("REF_CHQ_NO", "Amount", "C2" & StrRun), "U", "MAKER", "", "2027-01-01"), "BTNBtnView", StrFile)
        Assert.Equal({"0", "V002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("-1", FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "v", FnRows("REF_CHQ_NO", "Amount", "C2" & StrRun), "U", "MAKER"), "BTNBtnView", StrFile)(0))
    End Sub

    <Fact>
    Public Sub BRSUploadWaitsForASecondUserWhoPostsTheRows()
        Dim StrRows As String = FnRows("REF_CHQ_NO", "Amount", "A1" & StrRun, "A2" & StrRun)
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
        FnUi(New OM_BRSUpload(), FnUpReq("M_BRSUPLD", "BRS", "r", FnRows("REF_CHQ_NO", "Amount", "R1" & StrRun), "U", "MAKER"), "BTNBtnUpload", "")
        Assert.Equal("P004", FnMsgCodes(New OM_BRSUpload().FnSetToDB(FnUpReq("M_BRSUPLD", "BRS", "r", "", "R", "CHECKER"), False)(1)))
        Assert.Equal(0L, FnPending("BRS|r"))
    End Sub
End Class
