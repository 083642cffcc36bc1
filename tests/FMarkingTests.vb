''' <summary>The marking and receipt-number screens, each call as the start makes it, on accounts of this run.</summary>
Public Class FMarkingTests
    ''' <summary>
    ''' Account IDs are M plus StrRun plus a suffix. The constructor stores a, b, c, r and x, while
    ''' d and q are used without a stored account.
    ''' </summary>
    Private ReadOnly StrAcct As String = "M" & StrRun

    ''' <summary>
    ''' xUnit runs this before each test, so ON CONFLICT DO NOTHING lets the repeats pass. Only
    ''' account x gets C in the last column, the others get A, and the tests use x as the account a
    ''' new marking refuses.
    ''' </summary>
    Public Sub New()
        For Each StrSfx As String In {"a", "b", "c", "r", "x"}
            FnSql("INSERT INTO ""DEP_tAcctMst"" VALUES ('BR01', 'FD01', $1, 'Test holder', $2) ON CONFLICT DO NOTHING", StrAcct & StrSfx, If(StrSfx = "x", "C", "A"))
        Next
    End Sub

    ''' <summary>
    ''' Branch BR01, product FD01, the slabs and the other fields are fixed. Only the account,
    ''' pay-to name and HDU_PK_ID change, so a stored TXTPAYTO shows which request wrote it.
    ''' </summary>
    Private Function FnMarkReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrAcctId As String, Optional ByVal StrPayTo As String = "Self", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<DEP_tDupCertDetl><CustID>C01</CustID><BrID>BR01</BrID><BrName/><PrdID>FD01</PrdID><PrdName/><AcctID>" & StrAcctId & "</AcctID><CertType>TDS</CertType><SubmissionDate>2026-12-14</SubmissionDate><EndDate>2027-03-31</EndDate>" &
                     "<CBOAutoMaturity>Y</CBOAutoMaturity><Autoreneval>Y</Autoreneval><Renevaltype>P</Renevaltype><leanmarking>Y</leanmarking><leanmarktype>LOAN</leanmarktype><CBOCertType>15G</CBOCertType><CBOTaxReason>Senior</CBOTaxReason>" &
                     "<SLAB1AMTFRM>0</SLAB1AMTFRM><SLAB1AMTTO>50000</SLAB1AMTTO><SLAB2AMTFRM>50001</SLAB2AMTFRM><SLAB2AMTTO>100000</SLAB2AMTTO><SLAB1PERCENT>0</SLAB1PERCENT><SLAB2PERCENT>10</SLAB2PERCENT><TXTPAYTO>" & StrPayTo & "</TXTPAYTO><TXTIFSC>WELB0000001</TXTIFSC>" &
                     "<TXTOLD_IFICCODE/><TXTOLD_BANKNAME/><TXTOLD_IFSCACCTID/><TXTOLD_BRNAME/></DEP_tDupCertDetl><TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_FMARK", "evScrId", "SCR_FMARK", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' The same key fields fill both DEP_tDupCertDetl and ARC_tFileDetl. The account is StrAcct
    ''' plus StrSfx, which defaults to r, so receipt tests share account r unless they pass another
    ''' suffix.
    ''' </summary>
    Private Function FnRcptReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRcptNo As String, Optional ByVal StrPKID As String = "", Optional ByVal StrSfx As String = "r") As String
        Dim StrKey As String = "<CustID>C02</CustID><BrID>BR01</BrID><BrName/><PrdID>FD01</PrdID><PrdName/><AcctID>" & StrAcct & StrSfx & "</AcctID>"
        Return FnReq("<DEP_tDupCertDetl>" & StrKey & "<CertType>FDR</CertType><CertIssDt>2026-12-14</CertIssDt><RcptNo>" & StrRcptNo & "</RcptNo><TXTold_micrno>400002001</TXTold_micrno><TXTOLD_IFICCODE/><TXTOLD_BANKNAME>Old Bank</TXTOLD_BANKNAME><TXTOLD_IFSCACCTID/><TXTOLD_BRNAME/></DEP_tDupCertDetl>" &
                     "<ARC_tFileDetl>" & StrKey & "</ARC_tFileDetl><TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_RCPTMOD", "evScrId", "SCR_RCPT", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Returns the whole FnSetToDB reply, so callers can check the status as well as the codes.
    ''' </summary>
    Private Function FnMark(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrAcctId As String, Optional ByVal StrPayTo As String = "Self") As String()
        Return New OM_FMarking().FnSetToDB(FnMarkReq(StrTag, StrUsr, StrAcctId, StrPayTo), False)
    End Function

    ''' <summary>
    ''' The account ID is the $1 parameter, and the column name is joined into the quoted
    ''' identifier.
    ''' </summary>
    Private Function FnMain(ByVal StrCol As String, ByVal StrAcctId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""DEP_tDupCertDetl"" WHERE ""AcctID"" = $1", StrAcctId))
    End Function

    <Fact>
    Public Sub ANewMarkingStartsFromAnActiveAccountAndASecondUserApprovesIt()
        ' A new-record fetch fills the holder name from the account, while account x gives V274.
        Assert.Contains("<AcctName>Test holder</AcctName>", New OM_FMarking().FnFetchFrmDB(FnMarkReq("N", "MAKER", StrAcct & "a"), False)(1))
        Assert.Equal("V274", FnMsgCodes(New OM_FMarking().FnFetchFrmDB(FnMarkReq("N", "MAKER", StrAcct & "x"), False)(1)))
        ' After the NC stores the marking, the same new fetch gives V023. The MAKER's own approval
        ' gives P008, and only the CHECKER's gives P003 and Approve Y.
        Assert.Equal("P006", FnMsgCodes(FnMark("NC", "MAKER", StrAcct & "a")(1)))
        Assert.Equal("V023", FnMsgCodes(New OM_FMarking().FnFetchFrmDB(FnMarkReq("N", "MAKER", StrAcct & "a"), False)(1)))
        Assert.Equal("P008", FnMsgCodes(FnMark("A", "MAKER", StrAcct & "a")(1)))
        Assert.Equal("P003", FnMsgCodes(FnMark("A", "CHECKER", StrAcct & "a")(1)))
        Assert.Equal("Y", FnMain("Approve", StrAcct & "a"))
    End Sub

    <Fact>
    Public Sub AMarkingIsQueuedOnceAndASecondOneOfTheAccountIsRefused()
        ' The pending key is BR01|FD01|account, and exactly one queue row is expected, even with
        ' ParentMnuId set.
        Dim objMark As New OM_FMarking With {.ParentMnuId = "M_PARENT"}
        Assert.Equal("P006", FnMsgCodes(objMark.FnSetToDB(FnMarkReq("NC", "MAKER", StrAcct & "d"), False)(1)))
        Assert.Equal(1L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "BR01|FD01|" & StrAcct & "d"))
        ' A second NC for the same account answers status 0 with no message code at all.
        Dim StrRet() As String = FnMark("NC", "MAKER", StrAcct & "d")
        Assert.Equal({"0", ""}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub AChangeIsShownPendingUntilRejectedAndViewShowsTheApprovedRecord()
        ' Viewing the still-pending marking gives P019, so b is approved before the change.
        FnMark("NC", "MAKER", StrAcct & "b")
        Assert.Equal("P019", FnMsgCodes(New OM_FMarking().FnFetchFrmDB(FnMarkReq("V", "MAKER", StrAcct & "b"), False)(1)))
        FnMark("A", "CHECKER", StrAcct & "b")
        ' The U fetch finds the pending change by its queue PKID and shows Spouse. The reject
        ' answers P004 and leaves TXTPAYTO at Self and SendtoEdit at N.
        Assert.Equal("P001", FnMsgCodes(FnMark("MC", "MAKER", StrAcct & "b", "Spouse")(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "BR01|FD01|" & StrAcct & "b"))
        Assert.Contains("<TXTPAYTO>Spouse</TXTPAYTO>", New OM_FMarking().FnFetchFrmDB(FnMarkReq("U", "CHECKER", StrAcct & "b", "", StrPKID), False)(1))
        Assert.Equal("P004", FnMsgCodes(FnMark("R", "CHECKER", StrAcct & "b")(1)))
        Assert.Equal({"Self", "N"}, {FnMain("TXTPAYTO", StrAcct & "b"), FnMain("SendtoEdit", StrAcct & "b")})
        ' The M fetch sends pay-to Other but gets Self back, so it reads the stored row. The V
        ' fetch shows Approve Y.
        Assert.Contains("<TXTPAYTO>Self</TXTPAYTO>", New OM_FMarking().FnFetchFrmDB(FnMarkReq("M", "MAKER", StrAcct & "b", "Other"), False)(1))
        Assert.Contains("<Approve>Y</Approve>", New OM_FMarking().FnFetchFrmDB(FnMarkReq("V", "MAKER", StrAcct & "b"), False)(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheMarking()
        ' The draft is found by the largest PKID for the account's key, and the G fetch shows its
        ' pay-to Draft.
        Assert.Equal("P005", FnMsgCodes(FnMark("NF", "MAKER", StrAcct & "c", "Draft")(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", "BR01|FD01|" & StrAcct & "c"))
        Assert.Contains("<TXTPAYTO>Draft</TXTPAYTO>", New OM_FMarking().FnFetchFrmDB(FnMarkReq("G", "MAKER", StrAcct & "c", "", StrPKID), False)(1))
        ' The marking is stored before the delete, which answers P002 and removes the row.
        FnMark("NC", "MAKER", StrAcct & "c")
        Assert.Equal("P002", FnMsgCodes(New OM_FMarking().FnDeleteFrmDB(FnMarkReq("D", "MAKER", StrAcct & "c"), False)(1)))
        Assert.Null(FnSql("SELECT 1 FROM ""DEP_tDupCertDetl"" WHERE ""AcctID"" = $1", StrAcct & "c"))
    End Sub

    <Fact>
    Public Sub AReceiptNumberChangeIsApprovedAndTheOldOneKeptInTheHistory()
        ' R1 is stored and approved, then R2 is changed and approved, so the main row holds R2 and
        ' the newest history row holds R1.
        Assert.Equal("P006", FnMsgCodes(New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("NC", "MAKER", "R1"), False)(1)))
        Assert.Equal("P003", FnMsgCodes(New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("A", "CHECKER", "R1"), False)(1)))
        Call New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("MC", "MAKER", "R2"), False)
        Assert.Equal("P003", FnMsgCodes(New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("A", "CHECKER", "R2"), False)(1)))
        Assert.Equal("R2", FnMain("RcptNo", StrAcct & "r"))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""DEP_tDupCertDetl_H"" WHERE ""AcctID"" = $1", StrAcct & "r"))
        Assert.Contains("<RcptNo>R1</RcptNo>", New OM_ReceiptNoModification().FnFetchFrmDB(FnRcptReq("H", "MAKER", "", StrHist), False)(1))
        ' The first delete answers P002, and a second finds nothing and answers status 0.
        Assert.Equal("P002", FnMsgCodes(New OM_ReceiptNoModification().FnDeleteFrmDB(FnRcptReq("D", "MAKER", ""), False)(1)))
        Assert.Equal("0", New OM_ReceiptNoModification().FnDeleteFrmDB(FnRcptReq("D", "MAKER", ""), False)(0))
        ' With the row deleted, an MC gives status 0 and E001 and queues nothing. A reject also
        ' gives status 0 and E001.
        Dim StrRet() As String = New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("MC", "MAKER", "R3"), False)
        Assert.Equal({"0", "E001", "0"}, {StrRet(0), FnMsgCodes(StrRet(1)), CStr(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "BR01|FD01|" & StrAcct & "r"))})
        StrRet = New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("R", "CHECKER", "R3"), False)
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' Deleting the main row behind the queued NC makes the approval answer E014. The queue row
        ' is kept, so the count stays 1.
        Call New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("NC", "MAKER", "R4"), False)
        FnSql("DELETE FROM ""DEP_tDupCertDetl"" WHERE ""AcctID"" = $1", StrAcct & "r")
        StrRet = New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("A", "CHECKER", "R4"), False)
        Assert.Equal({"0", "E014", "1"}, {StrRet(0), FnMsgCodes(StrRet(1)), CStr(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "BR01|FD01|" & StrAcct & "r"))})
    End Sub

    <Fact>
    Public Sub AReceiptNumberIsQueuedOnceAndASecondOneOfTheAccountIsRefused()
        Dim objRcpt As New OM_ReceiptNoModification With {.ParentMnuId = "M_PARENT"}
        ' With ParentMnuId set, account q is queued once under its BR01|FD01 key.
        Assert.Equal("P006", FnMsgCodes(objRcpt.FnSetToDB(FnRcptReq("NC", "MAKER", "R1", StrSfx:="q"), False)(1)))
        Assert.Equal(1L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", "BR01|FD01|" & StrAcct & "q"))
        ' While q is pending, both a new NC and a GC are refused with status 0 and E001.
        For Each StrTag As String In {"NC", "GC"}
            Dim StrRet() As String = New OM_ReceiptNoModification().FnSetToDB(FnRcptReq(StrTag, "MAKER", "R1", StrSfx:="q"), False)
            Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Next
        ' Without the TBLCONTROLDEF block the call is expected to throw rather than answer.
        Assert.ThrowsAny(Of Exception)(Function() New OM_ReceiptNoModification().FnSetToDB(FnRcptReq("NC", "MAKER", "R1", StrSfx:="q").Replace("<TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID></TBLCONTROLDEF>", ""), False))
    End Sub

    <Fact>
    Public Sub TheGLHeadEventChecksTheHeadTyped()
        ' Both screens handle this event the same way: GL999 gives status 0 with V031, and GL100
        ' answers -1.
        Dim StrRet() As String = New OM_FMarking().FnCallFrmUIEvent(FnMarkReq("", "MAKER", StrAcct & "a"), "TXTGLHeadId", "TextChanged", "GL999")
        Assert.Equal({"0", "V031"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("-1", New OM_FMarking().FnCallFrmUIEvent(FnMarkReq("", "MAKER", StrAcct & "a"), "TXTGLHeadId", "TextChanged", "GL100")(0))
        StrRet = New OM_ReceiptNoModification().FnCallFrmUIEvent(FnRcptReq("", "MAKER", ""), "TXTGLHeadId", "TextChanged", "GL999")
        Assert.Equal({"0", "V031"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("-1", New OM_ReceiptNoModification().FnCallFrmUIEvent(FnRcptReq("", "MAKER", ""), "TXTGLHeadId", "TextChanged", "GL100")(0))
    End Sub
End Class
