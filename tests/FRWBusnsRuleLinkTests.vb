''' <summary>The business rule link screen, each call as the start makes it.</summary>
Public Class FRWBusnsRuleLinkTests
    ''' <summary>
    ''' Builds the screen request for a link from caller type MNU to one rule. It carries a single
    ''' grid line that binds StrRule with the Allow and Reject actions. StrPKID travels in
    ''' HDU_PK_ID, so draft and history fetches can name their row. The evOprtnTag entity variable
    ''' carries StrTag, which picks the path each call takes (N, NC, A, R, MC, M, H, NF, G, GC, D,
    ''' V).
    ''' </summary>
    Private Function FnRlReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrCaller As String, Optional ByVal StrRule As String = "BR1", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<FRW_tBRuleLnk><CallerType>MNU</CallerType><CallerTypeId>" & StrCaller & "</CallerTypeId><BruleId/><SuccessAction/><FailureAction/></FRW_tBRuleLnk><TBLCONTROL><OprBrID/><GRDBRDetails_GrdXml><GRID><L BruleId=""" & StrRule & """ SuccessAction=""Allow"" FailureAction=""Reject""/></GRID></GRDBRDetails_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_BRLNK", "evScrId", "SCR_RL", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrCaller As String, Optional ByVal StrRule As String = "BR1", Optional ByVal StrPKID As String = "") As String
        ' Calls FnSetToDB with the request and "false", then reduces element 1 of the result to
        ' its message codes, so each test compares only codes such as P006.
        Return FnMsgCodes(New WELNONO.SAM.OM.OM_FRWBusnsRuleLink_aspx().FnSetToDB(FnRlReq(StrTag, StrUsr, StrCaller, StrRule, StrPKID), "false")(1))
    End Function

    Private Function FnFetch(ByVal StrTag As String, ByVal StrCaller As String, Optional ByVal StrPKID As String = "") As String()
        ' Always fetches as MAKER with rule BR1. Callers read element 0 for the status and element
        ' 1 for the returned XML.
        Return New WELNONO.SAM.OM.OM_FRWBusnsRuleLink_aspx().FnFetchFrmDB(FnRlReq(StrTag, "MAKER", StrCaller, "BR1", StrPKID), "false")
    End Function

    Private Function FnLinks(ByVal StrCaller As String) As String
        ' Lists the caller's links as BruleId:ApproveReject, joined by commas, or returns an empty
        ' string when there are none. For example, an approved link to BR1 reads "BR1:YN" and a
        ' rejected one reads "BR1:NY".
        Return FnSql("SELECT coalesce(string_agg(""BruleId"" || ':' || ""Approve"" || ""Reject"", ','), '') FROM ""FRW_tBRuleLnk"" WHERE ""CallerTypeId"" = $1", StrCaller)
    End Function

    <Fact>
    Public Sub ANewLinkNeedsAKnownCallerAndRuleAndASecondUsersApproval()
        ' Suffixing StrRun gives each run its own caller id, so rows left in the database by
        ' earlier runs cannot collide with it.
        Dim StrCaller As String = "KA" & StrRun
        ' Registers the caller as a menu, which is what makes it a known caller; the "KNO" id is
        ' never inserted, so its fetch gets V002.
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"") VALUES ($1)", StrCaller)
        Assert.Equal("V002", FnMsgCodes(FnFetch("N", "KNO" & StrRun)(1)))
        Assert.Equal("-1", FnFetch("N", StrCaller)(0))
        ' BRX is not a known rule, so the save is refused with V002 and nothing waits for
        ' approval.
        Assert.Equal("V002", FnSet("NC", "MAKER", StrCaller, "BRX"))
        Assert.Equal("P006", FnSet("NC", "MAKER", StrCaller))
        ' While the first NC copy waits, a second NC for the same caller is refused with V027.
        Assert.Equal("V027", FnSet("NC", "MAKER", StrCaller))
        ' Approval by the same user who saved gets P008; only the CHECKER's approval below gets
        ' P003 and makes the link live.
        Assert.Equal("P008", FnSet("A", "MAKER", StrCaller))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrCaller))
        Assert.Equal("BR1:YN", FnLinks(StrCaller))
        ' The TextChanged event of TXTCallerTypeId reloads the approved link into the screen,
        ' success action included.
        Assert.Contains("<SuccessAction>Allow</SuccessAction>", New WELNONO.SAM.OM.OM_FRWBusnsRuleLink_aspx().FnCallFrmUIEvent(FnRlReq("", "MAKER", StrCaller), "TXTCallerTypeId", "TextChanged", "false")(1))
    End Sub

    <Fact>
    Public Sub AModificationIsApprovedIntoTheHistoryAndANewLinkRejected()
        Dim StrCaller As String = "KB" & StrRun
        ' Creates and approves a BR1 link, so the caller has a live link to modify.
        FnSet("NC", "MAKER", StrCaller)
        FnSet("A", "CHECKER", StrCaller)
        Assert.Equal("P001", FnSet("MC", "MAKER", StrCaller, "BR2"))
        ' A modify fetch already shows the pending BR2 before anyone approves it.
        Assert.Contains("BruleId=""BR2""", FnFetch("M", StrCaller)(1))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrCaller))
        Assert.Equal("BR2:YN", FnLinks(StrCaller))
        ' The newest history key for the caller points to the BR1 row that the approval replaced.
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""FRW_tBRuleLnk_H"" WHERE ""CallerTypeId"" = $1", StrCaller))
        Assert.Contains("BruleId=""BR1""", FnFetch("H", StrCaller, StrHist)(1))
        FnSet("NC", "MAKER", StrCaller & "r")
        Assert.Equal("P004", FnSet("R", "CHECKER", StrCaller & "r"))
        ' Rejection leaves the row in place with Approve N and Reject Y.
        Assert.Equal("BR1:NY", FnLinks(StrCaller & "r"))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrCaller & "r")(1)))
    End Sub

    <Fact>
    Public Sub ADraftIsConfirmedAndTheLinksDeleted()
        Dim StrCaller As String = "KD" & StrRun
        Assert.Equal("P005", FnSet("NF", "MAKER", StrCaller))
        ' Drafts of this screen are keyed as the caller id followed by "|MNU".
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrCaller & "|MNU"))
        ' The draft key alone finds the draft, so the caller argument is left empty.
        Assert.Contains("<CallerTypeId>" & StrCaller & "</CallerTypeId>", FnFetch("G", "", StrPKID)(1))
        Assert.Equal("P006", FnSet("GC", "MAKER", StrCaller, "BR1", StrPKID))
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_FRWBusnsRuleLink_aspx().FnDeleteFrmDB(FnRlReq("D", "MAKER", StrCaller), "false")(1)))
        ' Once the delete has run, the caller has no link rows left.
        Assert.Equal("", FnLinks(StrCaller))
    End Sub

    <Fact>
    Public Sub AnUnknownLinkIsNotReportedDeleted()
        Dim StrRet() As String = New WELNONO.SAM.OM.OM_FRWBusnsRuleLink_aspx().FnDeleteFrmDB(FnRlReq("D", "MAKER", "KNO" & StrRun), "false")
        ' Deleting a link that never existed returns status "0" and no P002.
        Assert.Equal("0", StrRet(0))
        Assert.DoesNotContain("P002", FnMsgCodes(StrRet(1)))
    End Sub
End Class
