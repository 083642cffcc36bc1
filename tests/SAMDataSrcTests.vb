''' <summary>The screen data source screen, each call as the start makes it.</summary>
Public Class SAMDataSrcTests
    ''' <summary>
    ''' Each test in this class appends its own letter to StrOp, so each test works on its own
    ''' operation rows. Only StrOp and StrOp &amp; "m" get the seeded master and detail rows below.
    ''' </summary>
    Private ReadOnly StrOp As String = "O" & StrRun

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this seeding runs before every test. ON
    ''' CONFLICT DO NOTHING lets the later runs leave the existing rows alone instead of failing on
    ''' the key.
    ''' </summary>
    Public Sub New()
        For Each StrId As String In {StrOp, StrOp & "m"}
            FnSql("INSERT INTO ""SAM_tBusnsOprtnMst"" VALUES ($1, 'Test operation', 'M_DATASRC') ON CONFLICT DO NOTHING", StrId)
            FnSql("INSERT INTO ""SAM_tBusnsOprtnDetls"" VALUES ($1, 'Amt') ON CONFLICT DO NOTHING", StrId)
        Next
    End Sub

    ''' <summary>
    ''' Builds the request that every call below sends. XMLDet1 is escaped twice, and
    ''' NewRecordAwaitsApprovalAndADuplicateRollsBack expects it stored as the plain
    ''' "&lt;TXTAcctId/&gt;". StrPKID fills HDU_PK_ID, which carries the pending, draft or history
    ''' key for the U, G and H fetches.
    ''' </summary>
    Private Function FnDsReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOprtn As String, Optional ByVal StrPKID As String = "", Optional ByVal StrDet3 As String = " Account Amount", Optional ByVal StrScr As String = "SCR01") As String
        Return FnReq("<SAM_tBOGrdDetls><ScrID>" & StrScr & "</ScrID><OprtnID>" & StrOprtn & "</OprtnID><XMLID>X</XMLID><XMLDet1>&amp;lt;TXTAcctId/&amp;gt;</XMLDet1><XMLDet2/><XMLDet3>" & StrDet3 & "</XMLDet3></SAM_tBOGrdDetls>" &
                     "<TBLCONTROL><HdnMenuIDLst>M_DATASRC</HdnMenuIDLst><OprBrId/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><Task/></TBLOMTASK>",
                     "evUsrId", StrUsr, "evMnuId", "M_DATASRC", "evScrId", "SCR_DS", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Always sends an empty HDU_PK_ID and the default screen SCR01, so FnPending's "SCR01|" key
    ''' matches each record saved through it.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOprtn As String, Optional ByVal StrDet3 As String = " Account Amount") As String()
        Return New OM_SAMDataSrc().FnSetToDB(FnDsReq(StrTag, StrUsr, StrOprtn, "", StrDet3), False)
    End Function

    ''' <summary>
    ''' StrCol goes into the SQL text as a quoted identifier, so it must be an exact column name.
    ''' </summary>
    Private Function FnMain(ByVal StrCol As String, ByVal StrOprtn As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tBOGrdDetls"" WHERE ""OprtnID"" = $1", StrOprtn))
    End Function

    ''' <summary>
    ''' Pending entries are keyed by screen and operation joined with "|", for example "SCR01|"
    ''' &amp; StrOp &amp; "b".
    ''' </summary>
    Private Function FnPending(ByVal StrOprtn As String) As Long
        Return CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "SCR01|" & StrOprtn))
    End Function

    <Fact>
    Public Sub NewRecordAwaitsApprovalAndADuplicateRollsBack()
        ' The first save answers "-1" with P006 and leaves Approve at "N".
        Dim StrRet() As String = FnSet("NC", "MAKER", StrOp & "a")
        Assert.Equal({"-1", "P006"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("N", FnMain("Approve", StrOp & "a"))
        Assert.Equal("<TXTAcctId/>", FnMain("XMLDet1", StrOp & "a"))
        ' Saving the same operation again must answer "0" with E001, and FnPending staying at 1
        ' shows it added no second pending entry.
        StrRet = FnSet("NC", "MAKER", StrOp & "a")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(1, FnPending(StrOp & "a"))
    End Sub

    <Fact>
    Public Sub ASecondUserApprovesAndTheMakerIsRefused()
        FnSet("NC", "MAKER", StrOp & "b")
        ' The maker approving their own record gets P008 and the row stays unapproved. CHECKER's
        ' approval sets Approve to "Y", records LstApprvdBy and clears the pending entry.
        Assert.Equal("P008", FnMsgCodes(FnSet("A", "MAKER", StrOp & "b")(1)))
        Assert.Equal("N", FnMain("Approve", StrOp & "b"))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrOp & "b")(1)))
        Assert.Equal("Y", FnMain("Approve", StrOp & "b"))
        Assert.Equal("CHECKER", FnMain("LstApprvdBy", StrOp & "b"))
        Assert.Equal(0, FnPending(StrOp & "b"))
        ' Approving a record that is already approved answers P007.
        Assert.Equal("P007", FnMsgCodes(FnSet("A", "CHECKER", StrOp & "b")(1)))
    End Sub

    <Fact>
    Public Sub AnApprovalThatCannotBeAppliedKeepsThePendingEntryAndTheMakerSeesTheScreen()
        FnSet("NC", "MAKER", StrOp & "f")
        ' When the maker tries to approve, the reply carries the screen data, checked here through
        ' its OprtnID.
        Assert.Contains("<OprtnID>" & StrOp & "f</OprtnID>", FnSet("A", "MAKER", StrOp & "f")(1))
        ' Deleting the main row directly leaves the pending entry with nothing to apply to. The
        ' checker's approval then answers "0" with both E014 and E001, and the pending entry is
        ' kept.
        FnSql("DELETE FROM ""SAM_tBOGrdDetls"" WHERE ""OprtnID"" = $1", StrOp & "f")
        Dim StrRet() As String = FnSet("A", "CHECKER", StrOp & "f")
        Assert.Equal({"0", "E014,E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(1, FnPending(StrOp & "f"))
    End Sub

    <Fact>
    Public Sub AModificationAwaitsApprovalAndARejectDropsIt()
        FnSet("NC", "MAKER", StrOp & "c")
        FnSet("A", "CHECKER", StrOp & "c")
        ' Changing an approved record answers P001 and sets SendtoEdit to "Y" while the change
        ' waits.
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrOp & "c", " Changed")(1)))
        Assert.Equal("Y", FnMain("SendtoEdit", StrOp & "c"))
        ' The pending entry's PKID is sent as HDU_PK_ID, so the U fetch returns the waiting copy
        ' with " Changed" and evRecStatus U.
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "SCR01|" & StrOp & "c"))
        Dim StrRet() As String = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("U", "CHECKER", StrOp & "c", StrPKID), False)
        Assert.Contains("<XMLDet3> Changed</XMLDet3>", StrRet(1))
        Assert.Contains("<evRecStatus>U</evRecStatus>", StrRet(1))
        ' Rejecting drops the pending change: XMLDet3 keeps its approved value, SendtoEdit goes
        ' back to "N" and no pending entry remains.
        Assert.Equal("P004", FnMsgCodes(FnSet("R", "CHECKER", StrOp & "c")(1)))
        Assert.Equal(" Account Amount", FnMain("XMLDet3", StrOp & "c"))
        Assert.Equal("N", FnMain("SendtoEdit", StrOp & "c"))
        Assert.Equal(0, FnPending(StrOp & "c"))
    End Sub

    <Fact>
    Public Sub ADraftIsSavedAndFetchedBack()
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", StrOp & "d", " Draft")(1)))
        ' max picks the newest draft for this key. The fetch then sends a different operation and
        ' XMLDet3, so the asserted OprtnID, XMLDet3 and HDU_PK_ID must all come from the stored
        ' draft, not from the request.
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", "SCR01|" & StrOp & "d"))
        Dim StrRet() As String = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("G", "MAKER", "other", StrPKID, " Empty"), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<OprtnID>" & StrOp & "d</OprtnID>", StrRet(1))
        Assert.Contains("<XMLDet3> Draft</XMLDet3>", StrRet(1))
        Assert.Contains("<HDU_PK_ID>" & StrPKID & "</HDU_PK_ID>", StrRet(1))
    End Sub

    <Fact>
    Public Sub FetchShowsThePendingCopyThenTheApprovedRecordItsViewAndHistory()
        FnSet("NC", "MAKER", StrOp & "m")
        ' Before approval, M returns the pending copy with evRecModifiedStatus "Y", and V answers
        ' P019 instead of record data.
        Dim StrRet() As String = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("M", "MAKER", StrOp & "m", "", " Screen"), False)
        Assert.Contains("<XMLDet3> Account Amount</XMLDet3>", StrRet(1))
        Assert.Contains("<evRecModifiedStatus>Y</evRecModifiedStatus>", StrRet(1))
        Assert.Equal("P019", FnMsgCodes(New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("V", "MAKER", StrOp & "m"), False)(1)))
        ' After approval, M and V answer "-1", and XMLDet2 is expected to hold the seeded 'Amt'
        ' detail of StrOp & "m".
        FnSet("A", "CHECKER", StrOp & "m")
        StrRet = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("M", "MAKER", StrOp & "m", "", " Screen"), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<XMLDet2> Amt=""""</XMLDet2>", StrRet(1))
        Assert.Contains("<XMLDet3> Account Amount</XMLDet3>", StrRet(1))
        StrRet = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("V", "MAKER", StrOp & "m"), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<Approve>Y</Approve>", StrRet(1))
        ' The history row holds the record as it was before approval, so fetching it by HistPKID
        ' shows Approve "N".
        Dim StrHist As String = CStr(FnSql("SELECT ""HistPKID"" FROM ""SAM_tBOGrdDetls_H"" WHERE ""OprtnID"" = $1", StrOp & "m"))
        StrRet = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("H", "MAKER", StrOp & "m", StrHist), False)
        Assert.Contains("<HistPKID>" & StrHist & "</HistPKID>", StrRet(1))
        Assert.Contains("<Approve>N</Approve>", StrRet(1))
    End Sub

    <Fact>
    Public Sub ANewEntryGetsItsDefaultsUnlessTheKeysAreWrongOrTaken()
        ' N answers V002 both for an unknown screen (NOSCR) and for an operation with no seeded
        ' rows (NOOP).
        Assert.Equal("V002", FnMsgCodes(New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("N", "MAKER", StrOp, "", "", "NOSCR"), False)(1)))
        Assert.Equal("V002", FnMsgCodes(New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("N", "MAKER", "NOOP"), False)(1)))
        ' For the seeded StrOp, N replaces the request's XMLID "X" and its XMLDet1 with defaults:
        ' "OPRTN_SCR01_" & StrOp and " TXTAcctId TXTAmt".
        Dim StrRet() As String = New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("N", "MAKER", StrOp), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<XMLID>OPRTN_SCR01_" & StrOp & "</XMLID>", StrRet(1))
        Assert.Contains("<XMLDet1> TXTAcctId TXTAmt</XMLDet1>", StrRet(1))
        ' Once a record exists for StrOp, N refuses it with V027.
        FnSet("NC", "MAKER", StrOp)
        Assert.Equal("V027", FnMsgCodes(New OM_SAMDataSrc().FnFetchFrmDB(FnDsReq("N", "MAKER", StrOp), False)(1)))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRecordAndItsPendingCopy()
        FnSet("NC", "MAKER", StrOp & "e")
        ' Delete answers P002 and removes both the main row and its pending entry.
        Dim StrRet() As String = New OM_SAMDataSrc().FnDeleteFrmDB(FnDsReq("D", "MAKER", StrOp & "e"), False)
        Assert.Equal("P002", FnMsgCodes(StrRet(1)))
        Assert.Null(FnSql("SELECT ""OprtnID"" FROM ""SAM_tBOGrdDetls"" WHERE ""OprtnID"" = $1", StrOp & "e"))
        Assert.Equal(0, FnPending(StrOp & "e"))
    End Sub

    <Fact>
    Public Sub InitPageSetsTheBranch()
        ' InitPage, sent with no operation tag, copies evBrId (BR01) into OprBrId and sets
        ' evTASKNAME to LowLevel.
        Dim StrRet() As String = New OM_SAMDataSrc().FnInitPage(FnDsReq("", "MAKER", StrOp), False)
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<OprBrId>BR01</OprBrId>", StrRet(1))
        Assert.Contains("<evTASKNAME>LowLevel</evTASKNAME>", StrRet(1))
    End Sub
End Class
