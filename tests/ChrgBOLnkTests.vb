''' <summary>The charges of business operations screen, each call as the start makes it.</summary>
Public Class ChrgBOLnkTests
    ''' <summary>
    ''' Every link in this class hangs off this one operation, and each test uses its own version
    ''' number.
    ''' </summary>
    Private ReadOnly StrOp As String = "OC" & StrRun
    ''' <summary>
    ''' Entity-escaped charge grids: StrTwo holds CH01 at 50 and CH02 at 2.5, and StrOne holds CH01
    ''' at 75. The history check below relies on the 2.5.
    ''' </summary>
    Private Const StrTwo As String = "&lt;ITEMDET&gt;&lt;Row ChrgID=""CH01"" ChrgAmt=""50""/&gt;&lt;Row ChrgID=""CH02"" ChrgAmt=""2.5""/&gt;&lt;/ITEMDET&gt;"
    Private Const StrOne As String = "&lt;ITEMDET&gt;&lt;Row ChrgID=""CH01"" ChrgAmt=""75""/&gt;&lt;/ITEMDET&gt;"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this insert runs before every test, and ON
    ''' CONFLICT DO NOTHING lets the repeats pass.
    ''' </summary>
    Public Sub New()
        FnSql("INSERT INTO ""SAM_tBusnsOprtnMst"" (""OprtnId"", ""OprtnName"", ""MnuId"") VALUES ($1, 'Test operation', 'M_CHRGBO') ON CONFLICT DO NOTHING", StrOp)
    End Sub

    ''' <summary>
    ''' An empty StrOprtn falls back to StrOp, so only tests that want an unknown operation pass
    ''' one. The queue and draft rows are keyed as operation|version, as the counts below show.
    ''' </summary>
    Private Function FnChReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrVrsn As String, Optional ByVal StrGrid As String = StrTwo, Optional ByVal StrPKID As String = "", Optional ByVal StrOprtn As String = "") As String
        Return FnReq("<SAM_tChrgBOLnk><BrId>BR01</BrId><OprtnId>" & If(StrOprtn = "", StrOp, StrOprtn) & "</OprtnId><OprtnName/><VrsnNo>" & StrVrsn & "</VrsnNo></SAM_tChrgBOLnk><TBLCONTROL><OprBrID/><ChrgDetls_GrdXml>" & StrGrid & "</ChrgDetls_GrdXml><DataGrid_GrdXml/></TBLCONTROL>" &
                     "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID/></TBLOMTASK><SAM_tChargeEntity><ChrgID/></SAM_tChargeEntity>",
                     "evUsrId", StrUsr, "evMnuId", "M_CHRGBO", "evScrId", "S_CHRGBO", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrVrsn As String, Optional ByVal StrGrid As String = StrTwo, Optional ByVal StrPKID As String = "", Optional ByVal StrOprtn As String = "") As String
        Return FnMsgCodes(New OM_ChrgBOLnk().FnSetToDB(FnChReq(StrTag, StrUsr, StrVrsn, StrGrid, StrPKID, StrOprtn), False)(1))
    End Function

    ''' <summary>
    ''' Reads one column of this class's operation at the given version, both passed as parameters.
    ''' </summary>
    Private Function FnLnk(ByVal StrCol As String, ByVal StrVrsn As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tChrgBOLnk"" WHERE ""OprtnId"" = $1 AND ""VrsnNo"" = $2", StrOp, StrVrsn))
    End Function

    <Fact>
    Public Sub ANewLinkNeedsAKnownOperationAndKnownChargesOnce()
        ' The refusals come before the valid NC: an unknown operation gives V031, an unknown
        ' charge CH99 gives V031, and CH01 twice gives V023.
        Assert.Equal("V031", FnSet("NC", "MAKER", "1", StrTwo, "", "NO" & StrOp))
        Assert.Equal("V031", FnSet("NC", "MAKER", "1", "&lt;ITEMDET&gt;&lt;Row ChrgID=""CH99"" ChrgAmt=""1""/&gt;&lt;/ITEMDET&gt;"))
        Assert.Equal("V023", FnSet("NC", "MAKER", "1", "&lt;ITEMDET&gt;&lt;Row ChrgID=""CH01"" ChrgAmt=""1""/&gt;&lt;Row ChrgID=""CH01"" ChrgAmt=""2""/&gt;&lt;/ITEMDET&gt;"))
        Assert.Equal("P006", FnSet("NC", "MAKER", "1"))
        Assert.Equal("N", FnLnk("Approve", "1"))
        ' One detail row per charge, so StrTwo gives 2.
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM ""SAM_tChrgBOLnkDtl"" WHERE ""OprtnId"" = $1 AND ""VrsnNo"" = '1'", StrOp)))
        Assert.Equal("V027", FnSet("NC", "MAKER", "1"))
        ' Version 9 was never stored, so an M fetch answers status 0 with V017.
        Dim StrRet() As String = New OM_ChrgBOLnk().FnFetchFrmDB(FnChReq("M", "MAKER", "9"), False)
        Assert.Equal({"0", "V017"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' A version of 21 nines is expected to throw rather than return a reply.
        Assert.ThrowsAny(Of Exception)(Function() New OM_ChrgBOLnk().FnSetToDB(FnChReq("NC", "MAKER", New String("9"c, 21)), False))
    End Sub

    <Fact>
    Public Sub ALinkUnderAParentMenuIsQueuedOnce()
        ' With ParentMnuId set, version 5 is still queued exactly once under StrOp|5.
        Assert.Equal("P006", FnMsgCodes(New OM_ChrgBOLnk() With {.ParentMnuId = "M_PARENT"}.FnSetToDB(FnChReq("NC", "MAKER", "5"), False)(1)))
        Assert.Equal(1L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrOp & "|5"))
    End Sub

    <Fact>
    Public Sub ApprovalModificationRejectionAndHistory()
        ' The MAKER approving its own link gets status 0 and P008. A CHECKER viewing the
        ' still-pending link gets P019.
        FnSet("NC", "MAKER", "2")
        Dim StrRet() As String = New OM_ChrgBOLnk().FnSetToDB(FnChReq("A", "MAKER", "2"), False)
        Assert.Equal({"0", "P008"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        StrRet = New OM_ChrgBOLnk().FnFetchFrmDB(FnChReq("V", "CHECKER", "2"), False)
        Assert.Equal({"0", "P019"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("P003", FnSet("A", "CHECKER", "2"))
        Assert.Equal("Y", FnLnk("Approve", "2"))
        ' The MC sets SendToEdit to Y, and the reject resets it to N. A second MC is then
        ' approved, and a reject after that approval gives E001.
        Assert.Equal("P001", FnSet("MC", "MAKER", "2", StrOne))
        Assert.Equal("Y", FnLnk("SendToEdit", "2"))
        Assert.Equal("P004", FnSet("R", "CHECKER", "2", StrOne))
        Assert.Equal("N", FnLnk("SendToEdit", "2"))
        FnSet("MC", "MAKER", "2", StrOne)
        Assert.Equal("P003", FnSet("A", "CHECKER", "2", StrOne))
        Assert.Equal("E001", FnSet("R", "CHECKER", "2", StrOne))
        ' After approval the detail holds only the single charge at 75. The newest history row
        ' keeps the replaced grid, so its H fetch shows 2.5.
        Assert.Equal("75", CStr(FnSql("SELECT ""ChrgAmt"" FROM ""SAM_tChrgBOLnkDtl"" WHERE ""OprtnId"" = $1 AND ""VrsnNo"" = '2'", StrOp)))
        StrRet = New OM_ChrgBOLnk().FnFetchFrmDB(FnChReq("V", "CHECKER", "2"), False)
        Assert.Contains("ChrgAmt=""75""", StrRet(1))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tChrgBOLnk_H"" WHERE ""OprtnId"" = $1", StrOp))
        Assert.Contains("ChrgAmt=""2.5""", New OM_ChrgBOLnk().FnFetchFrmDB(FnChReq("H", "CHECKER", "2", "", StrHist), False)(1))
    End Sub

    <Fact>
    Public Sub AConfirmedDraftIsSavedAndALinkIsDeleted()
        ' GC with the draft's PKID stores version 3 (P006) and removes that draft row.
        Assert.Equal("P005", FnSet("NF", "MAKER", "3"))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrOp & "|3"))
        Assert.Equal("P006", FnSet("GC", "MAKER", "3", StrTwo, StrPKID))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID))
        ' A second draft for the now-stored version 3 cannot be confirmed: GC gives status 0 and
        ' E001, and Approve stays N.
        FnSet("NF", "MAKER", "3")
        StrPKID = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrOp & "|3"))
        Dim StrRet() As String = New OM_ChrgBOLnk().FnSetToDB(FnChReq("GC", "MAKER", "3", StrTwo, StrPKID), False)
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("N", FnLnk("Approve", "3"))
        ' The first delete answers P002 and removes the link. A repeat answers status 0 and must
        ' leave no queue row.
        Assert.Equal("P002", FnMsgCodes(New OM_ChrgBOLnk().FnDeleteFrmDB(FnChReq("D", "MAKER", "3"), False)(1)))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tChrgBOLnk"" WHERE ""OprtnId"" = $1 AND ""VrsnNo"" = '3'", StrOp))
        Assert.Equal("0", New OM_ChrgBOLnk().FnDeleteFrmDB(FnChReq("D", "MAKER", "3"), False)(0))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrOp & "|3"))
    End Sub

    <Fact>
    Public Sub AMessageSetWithoutAButtonKeepsTheMessageBlockWhole()
        ' Empty button arguments leave the message XML as it was. Given arguments, a MSGBOXSET
        ' block is placed just before </ERRMSG>, so the block stays one element.
        Dim objOM As New OM_ChrgBOLnk
        Dim StrXml As String = "<ERRMSG><MSG><CODE>P001</CODE></MSG></ERRMSG>"
        objOM.FnAppenMsgSet(StrXml, "", "", "")
        Assert.Equal("<ERRMSG><MSG><CODE>P001</CODE></MSG></ERRMSG>", StrXml)
        objOM.FnAppenMsgSet(StrXml, "OK", "BTNOk", "Click")
        Assert.Equal("<ERRMSG><MSG><CODE>P001</CODE></MSG><MSGBOXSET><BTNTYPE>OK</BTNTYPE><DEFFOCUS>BTNOk</DEFFOCUS><DEFEVENT>Click</DEFEVENT></MSGBOXSET></ERRMSG>", StrXml)
    End Sub

    <Fact>
    Public Sub TheGLHeadEventChecksTheHeadTyped()
        ' GL999 is expected to give status 0 with V031, while GL100 answers -1.
        Dim StrRet() As String = New OM_ChrgBOLnk().FnCallFrmUIEvent(FnChReq("", "MAKER", "4"), "TXTGLHeadId", "TextChanged", "GL999")
        Assert.Equal({"0", "V031"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("-1", New OM_ChrgBOLnk().FnCallFrmUIEvent(FnChReq("", "MAKER", "4"), "TXTGLHeadId", "TextChanged", "GL100")(0))
    End Sub
End Class
