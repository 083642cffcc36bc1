''' <summary>The NACH reversal screen, each call as the start makes it, on claims of a branch of this run.</summary>
Public Class NACHReversalTests
    ''' <summary>
    ''' Branch id "N" plus the run value, seeded in the constructor so that these claims stay apart
    ''' from other rows.
    ''' </summary>
    Private ReadOnly StrBr As String = "N" & StrRun
    Private ReadOnly StrClaim1, StrClaim2 As String

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test inserts its own two debit claims for
    ''' product FD01: A1001 for 900 and A1002 for 700, on successive days. ON CONFLICT lets the
    ''' branch insert repeat, and RETURNING hands back the generated claim ids.
    ''' </summary>
    Public Sub New()
        FnSql("INSERT INTO ""SAM_tBrMst"" (""BrId"", ""BrName"") VALUES ($1, 'Test branch') ON CONFLICT DO NOTHING", StrBr)
        StrClaim1 = CStr(FnSql("INSERT INTO ""NACH_tClaim"" (""BrID"", ""PrdID"", ""AcctID"", ""TxnType"", ""ClaimDt"", ""Amt"") VALUES ($1, 'FD01', 'A1001', 'DR', '2026-12-02', 900) RETURNING ""ClaimID""", StrBr))
        StrClaim2 = CStr(FnSql("INSERT INTO ""NACH_tClaim"" (""BrID"", ""PrdID"", ""AcctID"", ""TxnType"", ""ClaimDt"", ""Amt"") VALUES ($1, 'FD01', 'A1002', 'DR', '2026-12-03', 700) RETURNING ""ClaimID""", StrBr))
    End Sub

    ''' <summary>
    ''' Builds the reversal request: this branch, a from date chosen by the test, a fixed month-end
    ''' to date, debit type, product FD01 and account A1001, then the control elements and any claim
    ''' rows. TotNoPrint defaults to "10". With "0" the save is refused with V082.
    ''' </summary>
    Private Function FnNachReq(ByVal StrTag As String, ByVal StrFrom As String, Optional ByVal StrNoPrint As String = "10", Optional ByVal StrRows As String = "") As String
        Return FnReq("<SAM_tClaim><Brid>" & StrBr & "</Brid><Fromdate>" & StrFrom & "</Fromdate><Todate>2026-12-31</Todate><Txntype>DR</Txntype><TotNoPrint>" & StrNoPrint & "</TotNoPrint><PRDID>FD01</PRDID><AcctID>A1001</AcctID></SAM_tClaim>" &
                     "<TBLCONTROL><OprBrID>BR01</OprBrID><AssetCode/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><Task/></TBLOMTASK>" & StrRows,
                     "evUsrId", "MAKER", "evMnuId", "M_NACHREV", "evScrId", "SCR_NACH", "evLogDt", "2026-12-14", "evLogTime", "0933", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' The id is compared as text because the tests hold claim ids as strings.
    ''' </summary>
    Private Function FnStatus(ByVal StrClaim As String) As String
        Return CStr(FnSql("SELECT ""Status"" FROM ""NACH_tClaim"" WHERE ""ClaimID""::text = $1", StrClaim))
    End Function

    <Fact>
    Public Sub FetchListsTheBranchClaimsAndRefusesDatesOutOfOrder()
        ' A fetch over an ordered range returns "-1" with the claim rows in element 2. A from date
        ' after the to date returns "1" with V017.
        Dim StrRet() As String = New OM_LOANS.OM_NACHReversal().FnFetchFrmDB(FnNachReq("N", "2026-12-01"))
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("ClaimID=""" & StrClaim1 & """", StrRet(2))
        StrRet = New OM_LOANS.OM_NACHReversal().FnFetchFrmDB(FnNachReq("N", "2027-01-01"))
        Assert.Equal({"1", "V017"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' BTNClaimProcess narrows the list to the request's account A1001, so A1002 of the same
        ' branch is absent.
        StrRet = New OM_LOANS.OM_NACHReversal().FnCallFrmUIEvent(FnNachReq("", "2026-12-01"), "BTNClaimProcess", "ServerClick")
        Assert.Contains("AcctID=""A1001""", StrRet(2))
        Assert.DoesNotContain("A1002", StrRet(2))
    End Sub

    <Fact>
    Public Sub SaveReversesTheSelectedClaimsOnceTheBusinessRuleHoldsAndDeleteUndoesThem()
        ' The first claim is selected with a reason; the second is not selected.
        Dim StrRows As String = "<NACH_tClaim><ClaimID>" & StrClaim1 & "</ClaimID><Select>Y</Select><RevRsn>Request</RevRsn></NACH_tClaim><NACH_tClaim><ClaimID>" & StrClaim2 & "</ClaimID><Select>N</Select><RevRsn/></NACH_tClaim>"
        Dim StrRet() As String = New OM_LOANS.OM_NACHReversal().FnSetToDB(FnNachReq("C", "2026-12-01", "0", StrRows))
        Assert.Equal({"0", "V082"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' With TotNoPrint 10 the save gives "-1" and P006. Only the selected claim moves to status
        ' R, and the other stays P.
        StrRet = New OM_LOANS.OM_NACHReversal().FnSetToDB(FnNachReq("C", "2026-12-01", "10", StrRows))
        Assert.Equal({"-1", "P006"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal({"R", "P"}, {FnStatus(StrClaim1), FnStatus(StrClaim2)})
        ' BTNClaimProcess_new then lists the reversed claim.
        Assert.Contains("ClaimID=""" & StrClaim1 & """", New OM_LOANS.OM_NACHReversal().FnCallFrmUIEvent(FnNachReq("", "2026-12-01"), "BTNClaimProcess_new", "ServerClick")(2))
        ' Delete gives "-1" and P004 and returns the claim to status P.
        StrRet = New OM_LOANS.OM_NACHReversal().FnDeleteFrmDB(FnNachReq("D", "2026-12-01"))
        Assert.Equal({"-1", "P004"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("P", FnStatus(StrClaim1))
    End Sub
End Class
