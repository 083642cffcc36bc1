Imports WELNONO.SAM.OM
''' <summary>The business operations master, each call as the start makes it.</summary>
Public Class BusinessOperationsMasterTests
    ''' <summary>
    ''' Operation IDs are B plus StrRun plus one letter per test; the letter x and the suffix none
    ''' are never stored.
    ''' </summary>
    Private ReadOnly StrOp As String = "B" & StrRun
    ''' <summary>
    ''' The grid is entity-escaped because it travels as text inside OperationDetails_GrdXml: two
    ''' heads, OptnID 1 and 2.
    ''' </summary>
    Private Const StrHeads As String = "&lt;ROOT&gt;&lt;ITEMDET OptnID=""1"" SeqNo=""1"" HeadName=""Amt""/&gt;&lt;ITEMDET OptnID=""2"" SeqNo=""2"" HeadName=""Chrg""/&gt;&lt;/ROOT&gt;"
    ''' <summary>
    ''' One settlement row, escaped the same way for SettlementDetails_GrdXml.
    ''' </summary>
    Private Const StrSetl As String = "&lt;ROOT&gt;&lt;ITEMDET SNo=""1"" SetlmntType=""CASH"" SetlmntDesc=""By cash""/&gt;&lt;/ROOT&gt;"

    ''' <summary>
    ''' The menu, screen and branch are fixed. Only the operation ID, name, heads grid and HDU_PK_ID
    ''' change per call.
    ''' </summary>
    Private Function FnOprReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOprtnId As String, Optional ByVal StrName As String = "Loan repayment", Optional ByVal StrHds As String = StrHeads, Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tBusnsOprtnMst><OprtnId>" & StrOprtnId & "</OprtnId><PrdId>PRD1</PrdId><OprtnName>" & StrName & "</OprtnName><OprtnTypeID>T1</OprtnTypeID><OprtnType>Cash</OprtnType></SAM_tBusnsOprtnMst>" &
                     "<TBLCONTROL><BrId/><OperationDetails_GrdXml>" & StrHds & "</OperationDetails_GrdXml><SettlementDetails_GrdXml>" & StrSetl & "</SettlementDetails_GrdXml><OptnID/><SetlmntID/></TBLCONTROL>" &
                     "<SAM_tBusnsOprtnDetls><OptnID/><SeqNo/><HeadName/></SAM_tBusnsOprtnDetls><SAM_tBusnsSetlmntOptns><SNo/><SetlmntType/><SetlmntDesc/></SAM_tBusnsSetlmntOptns>" &
                     "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><Task/></TBLOMTASK>",
                     "evUsrId", StrUsr, "evMnuId", "M_BUSOPR", "evScrId", "SCR_BUSOPR", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Returns just the message codes from element 1 of the FnSetToDB reply.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOprtnId As String, Optional ByVal StrName As String = "Loan repayment", Optional ByVal StrHds As String = StrHeads) As String
        Return FnMsgCodes(New OM_BusinessOperationsMaster().FnSetToDB(FnOprReq(StrTag, StrUsr, StrOprtnId, StrName, StrHds), "false")(1))
    End Function

    ''' <summary>
    ''' Sends an empty name and an empty heads grid, so anything a fetch returns about them comes
    ''' from storage.
    ''' </summary>
    Private Function FnFetch(ByVal StrTag As String, ByVal StrOprtnId As String, Optional ByVal StrPKID As String = "") As String()
        Return New OM_BusinessOperationsMaster().FnFetchFrmDB(FnOprReq(StrTag, "MAKER", StrOprtnId, "", "", StrPKID))
    End Function

    ''' <summary>
    ''' The operation ID is the $1 parameter, and the column name is joined into the quoted
    ''' identifier.
    ''' </summary>
    Private Function FnOprtn(ByVal StrCol As String, ByVal StrOprtnId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", StrOprtnId))
    End Function

    <Fact>
    Public Sub ANewOperationWithItsHeadsIsApprovedByASecondUser()
        ' NC is expected to store one detail row per head, so the two default heads give a count
        ' of 2.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrOp & "a"))
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM ""SAM_tBusnsOprtnDetls"" WHERE ""OprtnId"" = $1", StrOp & "a")))
        ' Viewing a record still pending approval answers P019. The MAKER's own approval answers
        ' P008, and only the CHECKER's answers P003.
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrOp & "a")(1)))
        Assert.Equal("P008", FnSet("A", "MAKER", StrOp & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrOp & "a"))
        Assert.Equal("Y", FnOprtn("Approve", StrOp & "a"))
        ' The grids come back entity-escaped, so &quot; is turned back into quotes before
        ' searching for the attributes.
        Dim StrRet As String = FnFetch("V", StrOp & "a")(1).Replace("&quot;", """")
        Assert.Contains("HeadName=""Chrg""", StrRet)
        Assert.Contains("SetlmntType=""CASH""", StrRet)
    End Sub

    <Fact>
    Public Sub TheChecksStopADuplicateAnOperationWithoutHeadsAndAnUnknownOne()
        ' A repeated NC gives V027, no heads gives V013, modifying an unknown ID gives V017, and a
        ' new-record fetch of a stored ID gives V027.
        FnSet("NC", "MAKER", StrOp & "b")
        Assert.Equal("V027", FnSet("NC", "MAKER", StrOp & "b"))
        Assert.Equal("V013", FnSet("NC", "MAKER", StrOp & "x", "No heads", ""))
        Assert.Equal("V017", FnMsgCodes(FnFetch("M", StrOp & "none")(1)))
        Assert.Equal("V027", FnMsgCodes(FnFetch("N", StrOp & "b")(1)))
    End Sub

    <Fact>
    Public Sub AChangeWaitsIsRejectedThenApproved()
        ' Operation c is approved first, so the MC is a change to an approved record. The M fetch
        ' shows the pending name Wrong, and the reject answers P004 and sets SendtoEdit back to N.
        FnSet("NC", "MAKER", StrOp & "c")
        FnSet("A", "CHECKER", StrOp & "c")
        Assert.Equal("P001", FnSet("MC", "MAKER", StrOp & "c", "Wrong"))
        Assert.Contains("<OprtnName>Wrong</OprtnName>", FnFetch("M", StrOp & "c")(1))
        Assert.Equal("P004", FnSet("R", "CHECKER", StrOp & "c", "Wrong"))
        Assert.Equal("N", FnOprtn("SendtoEdit", StrOp & "c"))
        ' The second change is approved into the master. The newest history row, by HistPKID DESC,
        ' still holds the earlier name.
        FnSet("MC", "MAKER", StrOp & "c", "Loan repayments")
        FnSet("A", "CHECKER", StrOp & "c", "Loan repayments")
        Assert.Equal("Loan repayments", FnOprtn("OprtnName", StrOp & "c"))
        Assert.Equal("Loan repayment", CStr(FnSql("SELECT ""OprtnName"" FROM ""SAM_tBusnsOprtnMst_H"" WHERE ""OprtnId"" = $1 ORDER BY ""HistPKID"" DESC LIMIT 1", StrOp & "c")))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheOperation()
        ' PKID is cast to text here, and the G fetch sends an empty operation ID, so the draft is
        ' found by PKID alone.
        Assert.Equal("P005", FnSet("NF", "MAKER", StrOp & "d", "Draft"))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrOp & "d"))
        Assert.Contains("<OprtnName>Draft</OprtnName>", FnFetch("G", "", StrPKID)(1))
        ' Operation e is created only to be deleted. P002 is expected, and no row may remain.
        FnSet("NC", "MAKER", StrOp & "e")
        Assert.Equal("P002", FnMsgCodes(New OM_BusinessOperationsMaster().FnDeleteFrmDB(FnOprReq("D", "MAKER", StrOp & "e"))(1)))
        Assert.Null(FnOprtn("OprtnId", StrOp & "e"))
    End Sub

    <Fact>
    Public Sub AnApprovalStoresThePendingChangeNotTheCheckersScreen()
        ' The CHECKER's request carries the default name "Loan repayment", yet the stored name
        ' becomes "Loan repayments", which shows the approval applies the queued change rather
        ' than the request's fields.
        FnSet("NC", "MAKER", StrOp & "f")
        FnSet("A", "CHECKER", StrOp & "f")
        FnSet("MC", "MAKER", StrOp & "f", "Loan repayments")
        Assert.Equal("P003", FnSet("A", "CHECKER", StrOp & "f"))
        Assert.Equal("Loan repayments", FnOprtn("OprtnName", StrOp & "f"))
        ' Deleting an operation that was never stored answers status 0.
        Assert.Equal("0", New OM_BusinessOperationsMaster().FnDeleteFrmDB(FnOprReq("D", "MAKER", StrOp & "none"))(0))
    End Sub
End Class
