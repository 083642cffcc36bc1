Imports WELNONO.OM_SysAdmin
''' <summary>The general codes screen, each call as the start makes it.</summary>
Public Class SAMGeneralTests
    ''' <summary>
    ''' Each test appends its own letter to StrCode, so the tests use separate codes.
    ''' </summary>
    Private ReadOnly StrCode As String = "G" & StrRun
    ''' <summary>
    ''' Grid of two items, MR and MS, each marked grdrecstatus "N". It is escaped once because it
    ''' sits inside GridDetails_GrdXml. A new code stores one SAM_tGeneralDet row per item, so two
    ''' in all.
    ''' </summary>
    Private Const StrGrid As String = "&lt;GRID&gt;&lt;ITEMDET ItemCode=""MR"" ItemDesc=""Mister"" grdrecstatus=""N""/&gt;&lt;ITEMDET ItemCode=""MS"" ItemDesc=""Miss"" grdrecstatus=""N""/&gt;&lt;/GRID&gt;"

    ''' <summary>
    ''' Code and BRDID both carry StrCd. StrMnu switches between M_GENERAL and M_GENERAL_AUTO, and
    ''' on M_GENERAL_AUTO the tests expect changes to be stored approved without waiting.
    ''' </summary>
    Private Function FnGenReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrCd As String, Optional ByVal StrDCode As String = "Titles", Optional ByVal StrMnu As String = "M_GENERAL", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<TBLCONTROL><GridDetails_GrdXml>" & StrGrid & "</GridDetails_GrdXml><OprBrID/><GrdActDet_GrdXml/></TBLCONTROL><SAM_tGeneral><Code>" & StrCd & "</Code><DCode>" & StrDCode & "</DCode><BrID>HO01</BrID><BRDID>" & StrCd & "</BRDID></SAM_tGeneral>" &
                     "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID/></TBLOMTASK>",
                     "evUsrId", StrUsr, "evMnuId", StrMnu, "evBRID", "HO01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrCd As String, Optional ByVal StrDCode As String = "Titles", Optional ByVal StrMnu As String = "M_GENERAL") As String()
        Return New OM_SAM_General().FnSetToDB(FnGenReq(StrTag, StrUsr, StrCd, StrDCode, StrMnu), False)
    End Function

    ''' <summary>
    ''' StrCol goes into the SQL text as a quoted identifier, so it must be an exact column name.
    ''' </summary>
    Private Function FnGen(ByVal StrCol As String, ByVal StrCd As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tGeneral"" WHERE ""Code"" = $1", StrCd))
    End Function

    <Fact>
    Public Sub ANewCodeWithItemsIsChangedAndApprovedByASecondUser()
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrCode & "a")(1)))
        Assert.Equal(2L, FnSql("SELECT count(*) FROM ""SAM_tGeneralDet"" WHERE ""Code"" = $1", StrCode & "a"))
        ' Viewing the code before it is approved answers P019.
        Assert.Equal("P019", FnMsgCodes(New OM_SAM_General().FnFetchFrmDB(FnGenReq("V", "MAKER", StrCode & "a"), False)(1)))
        ' The unapproved code can still be changed (P001). The maker's approval is refused with
        ' V040, and CHECKER's approval sets Approve, LstApprvdBy and the new DCode.
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrCode & "a", "Name titles")(1)))
        Assert.Equal("V040", FnMsgCodes(FnSet("A", "MAKER", StrCode & "a")(1)))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrCode & "a")(1)))
        Assert.Equal({"Y", "CHECKER", "Name titles"}, {FnGen("Approve", StrCode & "a"), FnGen("LstApprvdBy", StrCode & "a"), FnGen("DCode", StrCode & "a")})
        Assert.Contains("ItemCode=""MS""", New OM_SAM_General().FnFetchFrmDB(FnGenReq("V", "MAKER", StrCode & "a"), False)(1))
    End Sub

    <Fact>
    Public Sub ASecondUserApprovesANewCode()
        FnSet("NC", "MAKER", StrCode & "n")
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrCode & "n")(1)))
        Assert.Equal("Y", FnGen("Approve", StrCode & "n"))
    End Sub

    <Fact>
    Public Sub AChangeOnAMenuWithoutApprovalIsStoredApprovedAndNotAwaitingApproval()
        FnSet("NC", "MAKER", StrCode & "e", StrMnu:="M_GENERAL_AUTO")
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrCode & "e", "Name titles", "M_GENERAL_AUTO")(1)))
        ' On M_GENERAL_AUTO the change is written straight to the row: Approve "Y", SendToEdit "N"
        ' and the new DCode.
        Assert.Equal({"Y", "N", "Name titles"}, {FnGen("Approve", StrCode & "e"), FnGen("SendToEdit", StrCode & "e"), FnGen("DCode", StrCode & "e")})
    End Sub

    <Fact>
    Public Sub ATakenCodeARejectAndDeletesFollowTheApprovalState()
        FnSet("NC", "MAKER", StrCode & "b")
        ' N on a code that already exists answers V023.
        Assert.Equal("V023", FnMsgCodes(New OM_SAM_General().FnFetchFrmDB(FnGenReq("N", "MAKER", StrCode & "b"), False)(1)))
        Assert.Equal("P004", FnMsgCodes(FnSet("R", "CHECKER", StrCode & "b")(1)))
        Assert.Equal("Y", FnGen("Reject", StrCode & "b"))
        ' Deleting the rejected code answers P002 but keeps the row, setting IsActive to "N".
        Assert.Equal("P002", FnMsgCodes(New OM_SAM_General().FnDeleteFrmDB(FnGenReq("D", "MAKER", StrCode & "b"), False)(1)))
        Assert.Equal("N", FnGen("IsActive", StrCode & "b"))
        ' A code saved under M_GENERAL_AUTO is refused on delete with V099.
        FnSet("NC", "MAKER", StrCode & "c", StrMnu:="M_GENERAL_AUTO")
        Assert.Equal("V099", FnMsgCodes(New OM_SAM_General().FnDeleteFrmDB(FnGenReq("D", "MAKER", StrCode & "c"), False)(1)))
    End Sub

    <Fact>
    Public Sub ADraftIsSavedAndFetchedBack()
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", StrCode & "d")(1)))
        ' Here drafts are keyed by the code alone, without a screen prefix. The fetch sends
        ' "other", so the asserted Code must come from the draft.
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrCode & "d"))
        Assert.Contains("<Code>" & StrCode & "d</Code>", New OM_SAM_General().FnFetchFrmDB(FnGenReq("G", "MAKER", "other", StrPKID:=StrPKID), False)(1))
    End Sub
End Class
