''' <summary>The bank start-up screen, each call as the start makes it.</summary>
Public Class BanksysInitTests
    ''' <summary>
    ''' Bank name unique to the run. Tests add suffixes a to f, and each bank's first branch is that
    ''' name plus B.
    ''' </summary>
    Private ReadOnly StrBnk As String = "BNK" & StrRun

    ''' <summary>
    ''' The request carries the bank, its first branch and an address. The menu is M_BANKINIT unless
    ''' a test passes M_BANKINIT_AUTO, and StrPKID selects a history row for tag H.
    ''' </summary>
    Private Function FnBnkReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBnkName As String, Optional ByVal StrCmp As String = "Test Bank", Optional ByVal StrMnu As String = "M_BANKINIT", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tBanksysInit><BnkName>" & StrBnkName & "</BnkName><BussDt>2026-12-14</BussDt><PrdDescr/><VerNo/><RevisionNo/><BnkCurr>INR</BnkCurr><CmpName>" & StrCmp & "</CmpName><CurrRndFormat/><IsDenmReq>N</IsDenmReq><EODFlag/><BankLogo>logo.png</BankLogo><EnableNewAcctId/><AcctBridLength/><AcctPridLength/><AcctSeqidLength/><AcctSeqidGenSP/><IsDDAutoGen/></SAM_tBanksysInit>" &
                     "<SAM_tBrMst><BrId>" & StrBnkName & "B</BrId><BrName>Main</BrName></SAM_tBrMst><SAM_tAddDetl><Address>x</Address></SAM_tAddDetl><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", StrMnu, "evLogDt", "2026-12-14", "evBrId", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Saves through FnSetToDB with "false" and returns both the status and the answer.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrBnkName As String, Optional ByVal StrCmp As String = "Test Bank", Optional ByVal StrMnu As String = "M_BANKINIT") As String()
        Return New OM_BanksysInit().FnSetToDB(FnBnkReq(StrTag, StrUsr, StrBnkName, StrCmp, StrMnu), "false")
    End Function

    ''' <summary>
    ''' Reads one column of SAM_tBanksysInitDetl. The name is put into the SQL text, so only the
    ''' fixed names the tests pass go through it.
    ''' </summary>
    Private Function FnDetl(ByVal StrCol As String, ByVal StrBnkName As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tBanksysInitDetl"" WHERE ""BnkName"" = $1", StrBnkName))
    End Function

    <Fact>
    Public Sub ANewBankAndItsFirstBranchAreApprovedByASecondUserAndKeptInHistory()
        ' NC gives P006, a view while pending gives P019, and the maker's own approval gives V040.
        ' CHECKER's approval gives P003, records CHECKER as LstApprvdBy and approves branch aB.
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrBnk & "a")(1)))
        Assert.Equal("P019", FnMsgCodes(New OM_BanksysInit().FnFetchFrmDB(FnBnkReq("V", "MAKER", StrBnk & "a"), False)(1)))
        Assert.Equal("V040", FnMsgCodes(FnSet("A", "MAKER", StrBnk & "a")(1)))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrBnk & "a")(1)))
        Assert.Equal("CHECKER", FnDetl("LstApprvdBy", StrBnk & "a"))
        Assert.Equal("Y", CStr(FnSql("SELECT ""Approve"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBnk & "aB")))
        Assert.Contains("<BankLogo>logo.png</BankLogo>", New OM_BanksysInit().FnFetchFrmDB(FnBnkReq("V", "MAKER", StrBnk & "a"), False)(1))
        ' The history row of bank a is fetched with tag H and is expected to show Approve N.
        Dim StrHist As String = CStr(FnSql("SELECT ""HistPKID"" FROM ""SAM_tBanksysInit_H"" WHERE ""BnkName"" = $1", StrBnk & "a"))
        Assert.Contains("<Approve>N</Approve>", New OM_BanksysInit().FnFetchFrmDB(FnBnkReq("H", "MAKER", StrBnk & "a", StrPKID:=StrHist), False)(1))
    End Sub

    <Fact>
    Public Sub AChangeAwaitsApprovalAndAnUnapprovedBankIsRejected()
        ' Created under M_BANKINIT_AUTO, the bank is recorded as approved by AUTO.
        FnSet("NC", "MAKER", StrBnk & "b", StrMnu:="M_BANKINIT_AUTO")
        Assert.Equal("AUTO", FnDetl("LstApprvdBy", StrBnk & "b"))
        ' Changes sent under the default M_BANKINIT menu give P001 and set SendToEdit to Y. A
        ' second change also gives P001, and a modify fetch shows its CmpName, Changed Again.
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrBnk & "b", "Changed Bank")(1)))
        Assert.Equal("Y", FnDetl("SendToEdit", StrBnk & "b"))
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrBnk & "b", "Changed Again")(1)))
        Assert.Contains("<CmpName>Changed Again</CmpName>", New OM_BanksysInit().FnFetchFrmDB(FnBnkReq("M", "CHECKER", StrBnk & "b"), False)(1))
        ' Rejecting the unapproved bank c returns 0 and P004 and sets Reject to Y. A second
        ' rejection gives E001.
        FnSet("NC", "MAKER", StrBnk & "c")
        Dim StrRet() As String = FnSet("R", "CHECKER", StrBnk & "c")
        Assert.Equal({"0", "P004"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("Y", FnDetl("Reject", StrBnk & "c"))
        Assert.Equal("E001", FnMsgCodes(FnSet("R", "CHECKER", StrBnk & "c")(1)))
    End Sub

    <Fact>
    Public Sub AChangeNeedingNoApprovalIsAppliedAtOnce()
        ' Here the change is also sent under M_BANKINIT_AUTO, so it returns -1 and the new CmpName
        ' is already in SAM_tBanksysInit.
        FnSet("NC", "MAKER", StrBnk & "f", StrMnu:="M_BANKINIT_AUTO")
        Dim StrRet() As String = FnSet("MC", "MAKER", StrBnk & "f", "Changed Bank", StrMnu:="M_BANKINIT_AUTO")
        Assert.Equal({"-1", "P001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("Changed Bank", CStr(FnSql("SELECT ""CmpName"" FROM ""SAM_tBanksysInit"" WHERE ""BnkName"" = $1", StrBnk & "f")))
    End Sub

    <Fact>
    Public Sub ABankOrFirstBranchAlreadyStoredIsRefused()
        ' A second NC of bank d gives V023. Bank e is refused with V023 because its branch eB
        ' already exists, and no bank row for e is stored.
        FnSet("NC", "MAKER", StrBnk & "d", StrMnu:="M_BANKINIT_AUTO")
        Assert.Contains("V023", FnMsgCodes(FnSet("NC", "MAKER", StrBnk & "d", StrMnu:="M_BANKINIT_AUTO")(1)))
        FnSql("INSERT INTO ""SAM_tBrMst"" (""BrId"", ""BrName"") VALUES ($1, 'Taken')", StrBnk & "eB")
        Assert.Contains("V023", FnMsgCodes(FnSet("NC", "MAKER", StrBnk & "e", StrMnu:="M_BANKINIT_AUTO")(1)))
        Assert.Null(FnSql("SELECT ""BnkName"" FROM ""SAM_tBanksysInit"" WHERE ""BnkName"" = $1", StrBnk & "e"))
    End Sub
End Class
