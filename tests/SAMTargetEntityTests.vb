Imports WELNONO.OM_SysAdmin
''' <summary>The target screen, each call as the start makes it.</summary>
Public Class SAMTargetEntityTests
    ''' <summary>
    ''' Each test appends its own letter to StrTgt, so the tests use separate targets.
    ''' </summary>
    Private ReadOnly StrTgt As String = "T" & StrRun

    ''' <summary>
    ''' Purpose is "P" followed by the target id. StrBrId fills the record's BrID, while the login
    ''' branch evBrId is always HO01.
    ''' </summary>
    Private Function FnTgtReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrId As String, Optional ByVal StrAmt As String = "500000", Optional ByVal StrBrId As String = "HO01", Optional ByVal StrMnu As String = "M_TARGET", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<TBLCONTROL><OprBrID/></TBLCONTROL><SAM_tTargetEnt><TargetID>" & StrId & "</TargetID><BrID>" & StrBrId & "</BrID><Month>01</Month><Year>2026</Year><Purpose>P" & StrId & "</Purpose><FreqOption>M</FreqOption><TargetAmt>" & StrAmt & "</TargetAmt></SAM_tTargetEnt>" &
                     "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", StrMnu, "evBrId", "HO01", "evLogDt", "2026-12-14", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' StrMnu is passed by name because StrBrId and StrPKID sit between it and StrAmt in FnTgtReq.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrId As String, Optional ByVal StrAmt As String = "500000", Optional ByVal StrMnu As String = "M_TARGET") As String()
        Return New OM_SAM_TargetEntity().FnSetToDB(FnTgtReq(StrTag, StrUsr, StrId, StrAmt, StrMnu:=StrMnu), "false")
    End Function

    Private Function FnTgt(ByVal StrCol As String, ByVal StrId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tTargetEnt"" WHERE ""TargetID"" = $1", StrId))
    End Function

    <Fact>
    Public Sub ANewTargetIsApprovedByASecondUserThenChangedAndKeptInHistory()
        Assert.Equal("P006", FnMsgCodes(FnSet("NC", "MAKER", StrTgt & "a")(1)))
        ' The maker's own approval answers P010. CHECKER's approval answers P003, sets Approve to
        ' "Y" and records LstApprvdBy.
        Assert.Equal("P010", FnMsgCodes(FnSet("A", "MAKER", StrTgt & "a")(1)))
        Assert.Equal("P003", FnMsgCodes(FnSet("A", "CHECKER", StrTgt & "a")(1)))
        Assert.Equal({"Y", "CHECKER"}, {FnTgt("Approve", StrTgt & "a"), FnTgt("LstApprvdBy", StrTgt & "a")})
        ' Changing the amount to 650000 answers P001, and the new amount is already in the main
        ' row, with SendToEdit "Y".
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrTgt & "a", "650000")(1)))
        Assert.Equal({"650000", "Y"}, {FnTgt("TargetAmt", StrTgt & "a"), FnTgt("SendToEdit", StrTgt & "a")})
        ' The history row holds the record from before approval, so fetching it shows Approve "N".
        Dim StrHist As String = CStr(FnSql("SELECT ""HistPKID"" FROM ""SAM_tTargetEnt_H"" WHERE ""TargetID"" = $1", StrTgt & "a"))
        Assert.Contains("<Approve>N</Approve>", New OM_SAM_TargetEntity().FnFetchFrmDB(FnTgtReq("H", "MAKER", StrTgt & "a", StrPKID:=StrHist), "false")(1))
    End Sub

    <Fact>
    Public Sub ATargetIsCheckedRejectedAndDeleted()
        ' N with an empty id and the branch NOBR answers V031.
        Assert.Equal("V031", FnMsgCodes(New OM_SAM_TargetEntity().FnFetchFrmDB(FnTgtReq("N", "MAKER", "", StrBrId:="NOBR"), "false")(1)))
        FnSet("NC", "MAKER", StrTgt & "b")
        ' Saving the same id again answers V023.
        Assert.Equal("V023", FnMsgCodes(FnSet("NC", "MAKER", StrTgt & "b")(1)))
        Assert.Equal("P004", FnMsgCodes(FnSet("R", "CHECKER", StrTgt & "b")(1)))
        Assert.Equal("Y", FnTgt("Reject", StrTgt & "b"))
        ' After the reject and the delete, V answers P019.
        Assert.Equal("P002", FnMsgCodes(New OM_SAM_TargetEntity().FnDeleteFrmDB(FnTgtReq("D", "MAKER", StrTgt & "b"), "false")(1)))
        Assert.Equal("P019", FnMsgCodes(New OM_SAM_TargetEntity().FnFetchFrmDB(FnTgtReq("V", "MAKER", StrTgt & "b"), "false")(1)))
    End Sub

    <Fact>
    Public Sub ADraftAndAStoredTargetAreAnsweredWithTheLoginBranch()
        ' Both the draft fetch and the view of an approved target fill OprBrID with the login
        ' branch HO01, even though the request sends it empty.
        FnSet("NF", "MAKER", StrTgt & "e")
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrTgt & "e"))
        Assert.Contains("<OprBrID>HO01</OprBrID>", New OM_SAM_TargetEntity().FnFetchFrmDB(FnTgtReq("G", "MAKER", "", StrPKID:=StrPKID), "false")(1))
        FnSet("NC", "MAKER", StrTgt & "f")
        FnSet("A", "CHECKER", StrTgt & "f")
        Assert.Contains("<OprBrID>HO01</OprBrID>", New OM_SAM_TargetEntity().FnFetchFrmDB(FnTgtReq("V", "MAKER", StrTgt & "f"), "false")(1))
    End Sub

    <Fact>
    Public Sub ADraftIsSavedAndFetchedBack()
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", StrTgt & "d")(1)))
        ' max picks the newest draft for this id. The fetch sends an empty id, so the asserted
        ' TargetID comes from the draft.
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrTgt & "d"))
        Assert.Contains("<TargetID>" & StrTgt & "d</TargetID>", New OM_SAM_TargetEntity().FnFetchFrmDB(FnTgtReq("G", "MAKER", "", StrPKID:=StrPKID), "false")(1))
    End Sub
End Class
