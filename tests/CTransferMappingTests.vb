''' <summary>The account-transfer mapping screen, each call as the start makes it.</summary>
Public Class CTransferMappingTests
    ''' <summary>
    ''' The grid row is plain XML inside OPGRD_GrdXml, not entity-escaped as in the other screens:
    ''' one debit GL100 and credit GL200 row with the given narration.
    ''' </summary>
    Private Function FnCtReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOprtn As String, Optional ByVal StrNarr As String = "Cash to savings", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tBusnsAcctTrfmapng><OprtnID>" & StrOprtn & "</OprtnID></SAM_tBusnsAcctTrfmapng><SAM_tBusnsOprtnMst><OprtnTypeID/><OprtnType/><PrdID/></SAM_tBusnsOprtnMst><TBLCONTROL><OprBrID/><OPGRD_GrdXml><GRID><T DrGLHeadId=""GL100"" CrGLHeadId=""GL200"" Narration=""" & StrNarr & """/></GRID></OPGRD_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_ACTRF", "evScrId", "SCR_CT", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Returns only the message codes of the FnSetToDB reply. StrPKID is passed so GC can confirm a
    ''' draft.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOprtn As String, Optional ByVal StrNarr As String = "Cash to savings", Optional ByVal StrPKID As String = "") As String
        Return FnMsgCodes(New WELNONO.SAM.OM.OM_A_CTransferMapping_Add().FnSetToDB(FnCtReq(StrTag, StrUsr, StrOprtn, StrNarr, StrPKID), "false")(1))
    End Function

    ''' <summary>
    ''' Sends an empty narration, so a narration found in a fetch reply comes from storage.
    ''' </summary>
    Private Function FnFetch(ByVal StrTag As String, ByVal StrOprtn As String, Optional ByVal StrPKID As String = "") As String()
        Return New WELNONO.SAM.OM.OM_A_CTransferMapping_Add().FnFetchFrmDB(FnCtReq(StrTag, "MAKER", StrOprtn, "", StrPKID), "false")
    End Function

    ''' <summary>
    ''' Each mapping row becomes narration, a colon, then the Approve and Reject flags, with rows
    ''' joined by commas. For example, "Cash to savings:YN" is an approved, unrejected row. coalesce
    ''' turns no rows into "".
    ''' </summary>
    Private Function FnMapping(ByVal StrOprtn As String) As String
        Return FnSql("SELECT coalesce(string_agg(""Narration"" || ':' || ""Approve"" || ""Reject"", ','), '') FROM ""SAM_tBusnsAcctTrfmapng"" WHERE ""OprtnID"" = $1", StrOprtn)
    End Function

    <Fact>
    Public Sub ANewMappingNeedsAKnownOperationAndASecondUsersApproval()
        ' The operation is inserted straight into the master, because a mapping needs a known
        ' operation.
        Dim StrOp As String = "CT" & StrRun
        FnSql("INSERT INTO ""SAM_tBusnsOprtnMst"" VALUES ($1, 'Transfer test', 'M_ACTRF')", StrOp)
        ' An operation not in the master gives V002 on a new-record fetch, while the known one
        ' answers status -1.
        Assert.Equal("V002", FnMsgCodes(FnFetch("N", "CNO" & StrRun)(1)))
        Assert.Equal("-1", FnFetch("N", StrOp)(0))
        ' A second NC and a new fetch both give V027 once the mapping exists. Self-approval gives
        ' P008, and the CHECKER gives P003.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrOp))
        Assert.Equal("V027", FnSet("NC", "MAKER", StrOp))
        Assert.Equal("V027", FnMsgCodes(FnFetch("N", StrOp)(1)))
        Assert.Equal("P008", FnSet("A", "MAKER", StrOp))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrOp))
        Assert.Equal("Cash to savings:YN", FnMapping(StrOp))
        Assert.Contains("Narration=""Cash to savings""", FnFetch("V", StrOp)(1))
    End Sub

    ''' <summary>
    ''' The mapping is approved before the MC, so the change lands in history. The M fetch shows the
    ''' pending narration Changed, and the newest history row still shows the old one.
    ''' </summary>
    <Fact>
    Public Sub AModificationIsApprovedIntoTheHistoryAndANewRecordRejected()
        Dim StrOp As String = "CU" & StrRun
        FnSet("NC", "MAKER", StrOp)
        FnSet("A", "CHECKER", StrOp)
        Assert.Equal("P001", FnSet("MC", "MAKER", StrOp, "Changed"))
        Assert.Contains("Narration=""Changed""", FnFetch("M", StrOp)(1))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrOp))
        Assert.Equal("Changed:YN", FnMapping(StrOp))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tBusnsAcctTrfmapng_H"" WHERE ""OprtnID"" = $1", StrOp))
        Assert.Contains("Narration=""Cash to savings""", FnFetch("H", StrOp, StrHist)(1))
        ' Mapping r is new and rejected, so its flags read NY, and a later view still answers
        ' P019.
        FnSet("NC", "MAKER", StrOp & "r")
        Assert.Equal("P004", FnSet("R", "CHECKER", StrOp & "r"))
        Assert.Equal("Cash to savings:NY", FnMapping(StrOp & "r"))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrOp & "r")(1)))
    End Sub

    <Fact>
    Public Sub ADraftIsConfirmedAndTheMappingDeleted()
        Dim StrOp As String = "CD" & StrRun
        ' The draft's PKID goes into HDU_PK_ID so GC confirms it as a new mapping (P006). The
        ' delete then leaves no rows, so FnMapping returns "".
        Assert.Equal("P005", FnSet("NF", "MAKER", StrOp))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrOp))
        Assert.Contains("<OprtnID>" & StrOp & "</OprtnID>", FnFetch("G", "", StrPKID)(1))
        Assert.Equal("P006", FnSet("GC", "MAKER", StrOp, "Cash to savings", StrPKID))
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_A_CTransferMapping_Add().FnDeleteFrmDB(FnCtReq("D", "MAKER", StrOp), "false")(1)))
        Assert.Equal("", FnMapping(StrOp))
    End Sub

    <Fact>
    Public Sub ANewMappingWaitsOnceAndAnUnknownOneIsNotDeleted()
        Dim StrOp As String = "CP" & StrRun
        ' Exactly one queue row is expected for the new mapping. Deleting an operation never
        ' mapped answers status 0.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrOp))
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrOp)))
        Assert.Equal("0", New WELNONO.SAM.OM.OM_A_CTransferMapping_Add().FnDeleteFrmDB(FnCtReq("D", "MAKER", "CNO" & StrRun), "false")(0))
    End Sub
End Class
