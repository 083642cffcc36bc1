''' <summary>The business rule screen, each call as the start makes it.</summary>
Public Class FRWBusnsRulesEntTests
    Private Function FnBrReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRule As String, Optional ByVal StrDesc As String = "Balance floor", Optional ByVal StrPKID As String = "", Optional ByVal StrNewRows As String = "") As String
        ' Builds the rule request for product SB. It carries one existing subrule S1, whose
        ' description copies StrDesc, followed by any extra ITEMDET rows in StrNewRows. Because
        ' header and subrule share StrDesc, a change of description changes both.
        Return FnReq("<FRW_tBusnsRulesEnt><BRuleId>" & StrRule & "</BRuleId><BRuleDesc>" & StrDesc & "</BRuleDesc><PrdId>SB</PrdId></FRW_tBusnsRulesEnt><FRW_tBusnssubRules><SubRuleID/><SubRuleDesc/></FRW_tBusnssubRules>" &
                     "<TBLCONTROL><OprBrID>BR01</OprBrID><GRDSubRules_GrdXml><NewDataSet><ITEMDET SubRuleID=""S1"" SubRuleDesc=""" & StrDesc & """ FldName=""Bal"" Oprtr=""="" FldVal=""1000"" GrdRecStatus=""""/>" & StrNewRows & "</NewDataSet></GRDSubRules_GrdXml><GRDItems_GrdXml/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_BRULE", "evScrId", "SCR_BR", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRule As String, Optional ByVal StrDesc As String = "Balance floor", Optional ByVal StrPKID As String = "") As String
        ' Calls FnSetToDB with "false" and keeps only the message codes of element 1.
        Return FnMsgCodes(New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnSetToDB(FnBrReq(StrTag, StrUsr, StrRule, StrDesc, StrPKID), "false")(1))
    End Function

    Private Function FnFetch(ByVal StrTag As String, ByVal StrRule As String, Optional ByVal StrPKID As String = "") As String()
        ' Fetches as MAKER with an empty description, since a fetch reads the rule rather than
        ' writing it.
        Return New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnFetchFrmDB(FnBrReq(StrTag, "MAKER", StrRule, "", StrPKID), "false")
    End Function

    Private Function FnRule(ByVal StrRule As String) As String
        ' Returns "description:ApproveReject:subrule description", or an empty string when the
        ' rule does not exist. max() reduces the join to a single value when the rule has several
        ' subrules. For example, a freshly approved rule gives "Balance floor:YN:Balance floor".
        Return FnSql("SELECT coalesce(max(r.""BRuleDesc"" || ':' || r.""Approve"" || r.""Reject"" || ':' || s.""SubRuleDesc""), '') FROM ""FRW_tBusnsRulesEnt"" r LEFT JOIN ""FRW_tBusnssubRules"" s USING (""BRuleId"") WHERE ""BRuleId"" = $1", StrRule)
    End Function

    <Fact>
    Public Sub ANewRuleIsApprovedByASecondUserAndATakenIdIsRefused()
        Dim StrRule As String = "EA" & StrRun
        ' BR1 already exists, so a new-entry fetch for it is refused with V027.
        Assert.Equal("V027", FnMsgCodes(FnFetch("N", "BR1")(1)))
        Assert.Equal("P006", FnSet("NC", "MAKER", StrRule))
        ' While the NC copy waits, a draft confirmation for the same rule id is also refused with
        ' V027.
        Assert.Equal("V027", FnSet("GC", "MAKER", StrRule))
        Assert.Equal("P008", FnSet("A", "MAKER", StrRule))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrRule))
        ' The approved row reads Approve Y and Reject N, and its S1 subrule carries the same
        ' description.
        Assert.Equal("Balance floor:YN:Balance floor", FnRule(StrRule))
        Assert.Contains("<BRuleDesc>Balance floor</BRuleDesc>", FnFetch("V", StrRule)(1))
        ' TextChanged of TXTGLHeadId for a rule id that does not exist returns V017.
        Assert.Equal("V017", FnMsgCodes(New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnCallFrmUIEvent(FnBrReq("", "MAKER", "ENO" & StrRun), "TXTGLHeadId", "TextChanged", "false")(1)))
    End Sub

    <Fact>
    Public Sub AModificationIsApprovedIntoTheHistoryAndANewRuleRejected()
        Dim StrRule As String = "EB" & StrRun
        ' A modify fetch before the rule exists returns V017.
        Assert.Equal("V017", FnMsgCodes(FnFetch("M", StrRule)(1)))
        FnSet("NC", "MAKER", StrRule)
        FnSet("A", "CHECKER", StrRule)
        ' Passing "Changed" rewrites both the header and S1, because FnBrReq gives both the same
        ' description.
        Assert.Equal("P001", FnSet("MC", "MAKER", StrRule, "Changed"))
        Assert.Contains("<BRuleDesc>Changed</BRuleDesc>", FnFetch("M", StrRule)(1))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrRule))
        Assert.Equal("Changed:YN:Changed", FnRule(StrRule))
        ' The history fetch still returns the description as it was before the modification.
        Assert.Contains("<BRuleDesc>Balance floor</BRuleDesc>", FnFetch("H", StrRule)(1))
        FnSet("NC", "MAKER", StrRule & "r")
        Assert.Equal("P004", FnSet("R", "CHECKER", StrRule & "r"))
        Assert.Equal("Balance floor:NY:Balance floor", FnRule(StrRule & "r"))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrRule & "r")(1)))
    End Sub

    <Fact>
    Public Sub NewSubRulesOfAModificationGetIdsOfTheirOwn()
        Dim StrRule As String = "EN" & StrRun
        ' Builds a new subrule row with an empty SubRuleID and GrdRecStatus NI. The operator is
        ' written as &gt; so the request stays well-formed XML.
        Dim StrNew As String = "<ITEMDET SubRuleID="""" SubRuleDesc=""New"" FldName=""Bal"" Oprtr=""&gt;"" FldVal=""5"" GrdRecStatus=""NI""/>"
        FnSet("NC", "MAKER", StrRule)
        FnSet("A", "CHECKER", StrRule)
        ' Sends the new row twice, so two subrules arrive with the same empty id.
        Assert.Equal("P001", FnMsgCodes(New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnSetToDB(FnBrReq("MC", "MAKER", StrRule, StrNewRows:=StrNew & StrNew), "false")(1)))
        FnSet("A", "CHECKER", StrRule)
        ' After approval the rule has three subrules (S1 plus one for each new row), so each empty
        ' id received a distinct one.
        Assert.Equal(3L, CLng(FnSql("SELECT count(*) FROM ""FRW_tBusnssubRules"" WHERE ""BRuleId"" = $1", StrRule)))
    End Sub

    <Fact>
    Public Sub ADraftIsConfirmedAndTheRuleDeleted()
        Dim StrRule As String = "ED" & StrRun
        Assert.Equal("P005", FnSet("NF", "MAKER", StrRule))
        ' Unlike the link screen, this screen keys its draft by the rule id alone.
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrRule))
        Assert.Contains("<BRuleId>" & StrRule & "</BRuleId>", FnFetch("G", "", StrPKID)(1))
        Assert.Equal("P006", FnSet("GC", "MAKER", StrRule, "Balance floor", StrPKID))
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnDeleteFrmDB(FnBrReq("D", "MAKER", StrRule), "false")(1)))
        ' After the delete, FnRule finds nothing and returns an empty string.
        Assert.Equal("", FnRule(StrRule))
    End Sub

    <Fact>
    Public Sub ANewRuleWaitsOnceAndAnEmptyOrTakenIdIsNotSaved()
        Dim StrRule As String = "EP" & StrRun
        Assert.Equal("P006", FnSet("NC", "MAKER", StrRule))
        ' The first NC leaves exactly one pending copy for the rule id.
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrRule)))
        Dim StrRet() As String = New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnSetToDB(FnBrReq("NC", "MAKER", StrRule), "false")
        Assert.Equal("0", StrRet(0))
        ' A second NC for the same id returns status "0" and E001.
        Assert.Equal("E001", FnMsgCodes(StrRet(1)))
        StrRet = New WELNONO.SAM.OM.OM_FRWBusnsRulesEnt().FnSetToDB(FnBrReq("NC", "MAKER", ""), "false")
        Assert.Equal("0", StrRet(0))
        ' An empty rule id is refused with status "0" and V013.
        Assert.Equal("V013", FnMsgCodes(StrRet(1)))
    End Sub
End Class
