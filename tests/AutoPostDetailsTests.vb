''' <summary>The automatic posting purposes and GL automatic posting screens, each call as the start makes it.</summary>
Public Class AutoPostDetailsTests
    ''' <summary>
    ''' Builds a posting purpose request with a fixed GL head and an empty OprBrId. HDU_PK_ID
    ''' carries a draft or history PKID when one is given. The tag and the user vary, so one purpose
    ''' can be driven through its create, approve, change, reject and delete stages.
    ''' </summary>
    Private Function FnApReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrPurpose As String, Optional ByVal StrDescr As String = "Interest", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tAutoPostDetls><Purpose>" & StrPurpose & "</Purpose><PurposeDescr>" & StrDescr & "</PurposeDescr><GLHeadId>GL3001</GLHeadId><Narration>Auto</Narration></SAM_tAutoPostDetls>" &
                     "<TBLCONTROL><OprBrId/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_AUTOPOST", "evScrId", "SCR_AP", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Builds a GL posting request. StrGLHead goes in the main GLHeadId and is left empty where the
    ''' business rule should refuse it. TBLCONTROL carries the edited values of grid row 2 (Dr,
    ''' OWRTN2, GL2009, Changed), which the grid update event reads. DataGrid1 carries the escaped
    ''' grid XML.
    ''' </summary>
    Private Function FnGlReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrOption As String, ByVal StrGLHead As String, Optional ByVal StrGrid As String = "") As String
        Return FnReq("<SAM_tGLAutoPostDetls><Option>" & StrOption & "</Option><Task>GeneralClearing</Task><GLHeadId>" & StrGLHead & "</GLHeadId><Details>Clearing</Details></SAM_tGLAutoPostDetls>" &
                     "<TBLCONTROL><Option>Outward</Option><OprBrID/><DataGrid1>" & StrGrid & "</DataGrid1><DataGrid2/><Rownum>2</Rownum><Type>Dr</Type><Purpose>OWRTN2</Purpose><GLHeadId>GL2009</GLHeadId><Details>Changed</Details></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_GLAUTOPOST", "evScrId", "SCR_GLAP", "evLogDt", "2026-12-14", "evBusnsDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Saves through FnSetToDB with False as its second argument and returns both the status and
    ''' the answer XML.
    ''' </summary>
    Private Function FnAp(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrPurpose As String, Optional ByVal StrDescr As String = "Interest", Optional ByVal StrPKID As String = "") As String()
        Return New OM_AutoPostDetails().FnSetToDB(FnApReq(StrTag, StrUsr, StrPurpose, StrDescr, StrPKID), False)
    End Function

    ''' <summary>
    ''' Reads one column of the stored purpose. The column name is put into the SQL text rather than
    ''' bound, so only the fixed names the tests pass go through it.
    ''' </summary>
    Private Function FnMain(ByVal StrCol As String, ByVal StrPurpose As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tAutoPostDetls"" WHERE ""Purpose"" = $1", StrPurpose))
    End Function

    <Fact>
    Public Sub ANewPurposeIsTakenOnceAndASecondUserApprovesIt()
        ' The first NC by MAKER gives P006. The same purpose sent again gives status 0, and a
        ' new-entry fetch of it gives V023.
        Assert.Equal("P006", FnMsgCodes(FnAp("NC", "MAKER", "A" & StrRun)(1)))
        Assert.Equal("0", FnAp("NC", "MAKER", "A" & StrRun)(0))
        Assert.Equal("V023", FnMsgCodes(New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("N", "MAKER", "A" & StrRun), False)(1)))
        ' Approval by the same user who made the entry returns 0. Only CHECKER's approval returns
        ' -1 and sets Approve to Y in the table.
        Assert.Equal("0", FnAp("A", "MAKER", "A" & StrRun)(0))
        Assert.Equal("-1", FnAp("A", "CHECKER", "A" & StrRun)(0))
        Assert.Equal("Y", FnMain("Approve", "A" & StrRun))
    End Sub

    <Fact>
    Public Sub AChangeShowsPendingUntilRejectedAndViewNeedsApproval()
        FnAp("NC", "MAKER", "B" & StrRun)
        ' A view of a purpose that is still awaiting approval gives P019. CHECKER then approves
        ' it, so the next MC is a change to an approved row.
        Assert.Equal("P019", FnMsgCodes(New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("V", "MAKER", "B" & StrRun), False)(1)))
        FnAp("A", "CHECKER", "B" & StrRun)
        ' The change gives P001. A modify fetch then shows the pending description, Changed, not
        ' the stored Interest.
        Assert.Equal("P001", FnMsgCodes(FnAp("MC", "MAKER", "B" & StrRun, "Changed")(1)))
        Assert.Contains("<PurposeDescr>Changed</PurposeDescr>", New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("M", "MAKER", "B" & StrRun), False)(1))
        ' CHECKER's rejection returns -1. The stored row keeps Interest with Reject N, and a view
        ' still shows Approve Y.
        Assert.Equal("-1", FnAp("R", "CHECKER", "B" & StrRun)(0))
        Assert.Equal({"Interest", "N"}, {FnMain("PurposeDescr", "B" & StrRun), FnMain("Reject", "B" & StrRun)})
        Assert.Contains("<Approve>Y</Approve>", New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("V", "MAKER", "B" & StrRun), False)(1))
        ' The newest history row of the purpose is fetched with tag H, its HistPKID sent in
        ' HDU_PK_ID, and that id is expected back in the answer.
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tAutoPostDetls_H"" WHERE ""Purpose"" = $1", "B" & StrRun))
        Assert.Contains("<HistPKID>" & StrHist & "</HistPKID>", New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("H", "MAKER", "B" & StrRun, "", StrHist), False)(1))
        ' A modify fetch of a purpose that was never created gives V031.
        Assert.Equal("V031", FnMsgCodes(New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("M", "MAKER", "none" & StrRun), False)(1)))
    End Sub

    <Fact>
    Public Sub ADraftIsSavedOverAndFetchedAndDeleteRemovesAPurpose()
        ' NF saves a draft. Its PKID is read back as the highest SAM_tDraft PKID for the purpose.
        FnAp("NF", "MAKER", "C" & StrRun, "First")
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", "C" & StrRun))
        ' GF with that PKID saves Second over the draft and gives P005. A G fetch with an empty
        ' purpose still finds the draft by its PKID.
        Assert.Equal("P005", FnMsgCodes(FnAp("GF", "MAKER", "C" & StrRun, "Second", StrPKID)(1)))
        Assert.Contains("<PurposeDescr>Second</PurposeDescr>", New OM_AutoPostDetails().FnFetchFrmDB(FnApReq("G", "MAKER", "", "", StrPKID), False)(1))
        ' NC creates the purpose so the delete has a row. Delete is expected to give P002 and
        ' leave no SAM_tAutoPostDetls row.
        FnAp("NC", "MAKER", "C" & StrRun)
        Assert.Equal("P002", FnMsgCodes(New OM_AutoPostDetails().FnDeleteFrmDB(FnApReq("D", "MAKER", "C" & StrRun), False)(1)))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tAutoPostDetls"" WHERE ""Purpose"" = $1", "C" & StrRun))
    End Sub

    <Fact>
    Public Sub ADeleteOfAMissingPurposeIsNotToldDone()
        ' A delete of a purpose that was never stored must return 0 with no message codes, both on
        ' this screen and on the GL posting screen.
        Dim StrRet() As String = New OM_AutoPostDetails().FnDeleteFrmDB(FnApReq("D", "MAKER", "none" & StrRun), False)
        Assert.Equal({"0", ""}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("0", CStr(New OM_SysAdmin.OM_GLAutoPostDetails().FnDeleteFrmDB(FnGlReq("D", "MAKER", "none" & StrRun, ""), False)(0)))
    End Sub

    <Fact>
    Public Sub AGLPostingNeedsItsGLHeadByTheBusinessRuleAndAwaitsApproval()
        ' With an empty GL head, the entry is refused with status 0, and the codes read V561
        ' twice.
        Dim StrRet() As String = New OM_SysAdmin.OM_GLAutoPostDetails().FnSetToDB(FnGlReq("NC", "MAKER", "O" & StrRun, ""), False)
        Assert.Equal({"0", "V561,V561"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' With GL2001 the same entry gives P006 and leaves exactly one SAM_tUnAuth row for
        ' M_GLAUTOPOST and this option.
        Assert.Equal("P006", FnMsgCodes(New OM_SysAdmin.OM_GLAutoPostDetails().FnSetToDB(FnGlReq("NC", "MAKER", "O" & StrRun, "GL2001"), False)(1)))
        Assert.Equal(1L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_GLAUTOPOST' AND ""TblVal"" = $1", "O" & StrRun))
        ' CHECKER approves with an empty GL head in the request, and the test checks only that
        ' Approve becomes Y.
        Call New OM_SysAdmin.OM_GLAutoPostDetails().FnSetToDB(FnGlReq("A", "CHECKER", "O" & StrRun, ""), False)
        Assert.Equal("Y", CStr(FnSql("SELECT ""Approve"" FROM ""SAM_tGLAutoPostDetls"" WHERE ""Option"" = $1", "O" & StrRun)))
    End Sub

    <Fact>
    Public Sub ANewGLPostingGetsTheOutwardGridAndARowIsUpdatedInIt()
        ' The new-entry fetch answers the outward grid with purpose OWRTN. The grid is
        ' HTML-encoded inside the answer, so it is decoded before the search.
        Dim StrRet() As String = New OM_SysAdmin.OM_GLAutoPostDetails().FnFetchFrmDB(FnGlReq("N", "MAKER", "O" & StrRun, ""), False)
        Assert.Contains("Purpose=""OWRTN""", Net.WebUtility.HtmlDecode(StrRet(1)))
        ' Grid row 2 (Cr, OWRTN, GL2002) is sent escaped. The BTNUpdGrd click is expected to
        ' replace it with the TBLCONTROL values OWRTN2 and GL2009.
        Dim StrGrid As String = "&lt;NewDataSet&gt;&lt;ITEMDET Rownum=""2"" Type=""Cr"" Purpose=""OWRTN"" GLHeadId=""GL2002"" Details=""Return"" /&gt;&lt;/NewDataSet&gt;"
        StrRet = New OM_SysAdmin.OM_GLAutoPostDetails().FnCallFrmUIEvent(FnGlReq("", "MAKER", "O" & StrRun, "", StrGrid), "BTNUpdGrd", "Click", False)
        Assert.Contains("Purpose=""OWRTN2"" GLHeadId=""GL2009""", Net.WebUtility.HtmlDecode(StrRet(1)))
        ' The CY list is expected to include INR as a BnkCurr.
        Assert.Contains("<BnkCurr>INR</BnkCurr>", New OM_SysAdmin.OM_GLAutoPostDetails().FnRtnListItem("CY", FnGlReq("", "MAKER", "", "")))
    End Sub
End Class
