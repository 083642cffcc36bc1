''' <summary>The bank settings screen, each call as the start makes it.</summary>
Public Class BankSettingTests
    ''' <summary>
    ''' Bank name unique to the run, so the row the constructor writes is this run's own.
    ''' </summary>
    Private ReadOnly StrBank As String = "BANK_" & StrRun

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from BnkCurr INR, even after
    ''' the modify test has stored USD.
    ''' </summary>
    Public Sub New()
        FnSql("INSERT INTO ""SAM_tBanksysInit"" VALUES ($1, '2026-12-14', 'Core', '1.0', '0', 'INR', 'Test Bank', '0.01', 'N') ON CONFLICT (""BnkName"") DO UPDATE SET ""BnkCurr"" = 'INR'", StrBank)
    End Sub

    ''' <summary>
    ''' Request with the currency given or left empty. evBusnsDt is 2026-12-15 while the stored
    ''' BussDt is 2026-12-14, so the init test can tell which one is used.
    ''' </summary>
    Private Function FnBankReq(ByVal StrTag As String, ByVal StrBankName As String, Optional ByVal StrCurr As String = "") As String
        Return FnReq("<SAM_tBanksysInit><BnkName>" & StrBankName & "</BnkName><BussDt>2026-12-14</BussDt><PrdDescr>Core 2</PrdDescr><VerNo>2.0</VerNo><RevisionNo>1</RevisionNo><BnkCurr>" & StrCurr & "</BnkCurr><CmpName>Test Bank plc</CmpName><CurrRndFormat>0.05</CurrRndFormat><IsDenmReq>Y</IsDenmReq></SAM_tBanksysInit>",
                     "evUsrId", "U1", "evMnuId", "M_BANK", "evLogDt", StrRun, "evOprtnTag", StrTag, "evBusnsDt", "2026-12-15")
    End Function

    <Fact>
    Public Sub InitPageSetsTheBusinessDate()
        ' The page init is expected to return -1 and put BussDt 2026-12-15, the business date from
        ' the request, into the answer.
        Dim StrRet() As String = New OM_BankSetting().FnInitPage(FnBankReq("", StrBank))
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<BussDt>2026-12-15</BussDt>", StrRet(1))
    End Sub

    <Fact>
    Public Sub FetchReturnsTheStoredSettingsOrV017()
        Dim StrRet() As String = New OM_BankSetting().FnFetchFrmDB(FnBankReq("M", StrBank), "false")
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<BnkCurr>INR</BnkCurr>", StrRet(1))
        ' An unknown bank name returns 0 and V017.
        StrRet = New OM_BankSetting().FnFetchFrmDB(FnBankReq("M", "NO_" & StrBank), "false")
        Assert.Equal("0", StrRet(0))
        Assert.Equal("V017", FnMsgCodes(StrRet(1)))
    End Sub

    <Fact>
    Public Sub ModifySavesTheSettings()
        ' MC returns -1 and P006, and USD is read back from the table at once, with no approval
        ' step.
        Dim StrRet() As String = New OM_BankSetting().FnSetToDB(FnBankReq("MC", StrBank, "USD"), "false")
        Assert.Equal("-1", StrRet(0))
        Assert.Equal("P006", FnMsgCodes(StrRet(1)))
        Assert.Equal("USD", CStr(FnSql("SELECT ""BnkCurr"" FROM ""SAM_tBanksysInit"" WHERE ""BnkName"" = $1", StrBank)))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnknownBankIsNotToldSaved()
        ' An unknown bank changes no row, so the save returns 0 and no message codes.
        Dim StrRet() As String = New OM_BankSetting().FnSetToDB(FnBankReq("MC", "NO_" & StrBank, "USD"), "false")
        Assert.Equal({"0", ""}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub ListItemsListTheBanks()
        Assert.Contains("<BnkName>" & StrBank & "</BnkName>", New OM_BankSetting().FnRtnListItem("BANKNAME", FnBankReq("", StrBank)))
    End Sub

    <Fact>
    Public Sub UIEventAndDeleteAnswerTheScreenAsSent()
        ' Both the button click and the delete return -1. The delete echoes the request's CmpName,
        ' Test Bank plc, not the stored Test Bank.
        Dim StrReq As String = FnBankReq("", StrBank)
        Assert.Equal("-1", CStr(New OM_BankSetting().FnCallFrmUIEvent(StrReq, "BTNOk", "Click", "false")(0)))
        Dim StrRet() As String = New OM_BankSetting().FnDeleteFrmDB(StrReq, "false")
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<CmpName>Test Bank plc</CmpName>", StrRet(1))
    End Sub
End Class
