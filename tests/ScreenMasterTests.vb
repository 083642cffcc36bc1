Imports WELNONO.SAM.OM
''' <summary>The screen master, each call as the start makes it.</summary>
Public Class ScreenMasterTests
    ''' <summary>
    ''' Each test appends its own letter to StrScr, so the tests use separate screens.
    ''' </summary>
    Private ReadOnly StrScr As String = "S" & StrRun

    ''' <summary>
    ''' Every request asks for one approval level and names SAM_tX as the table, with key field Id.
    ''' StrPKID fills HDU_PK_ID for the G and H fetches.
    ''' </summary>
    Private Function FnScrReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrScrId As String, Optional ByVal StrName As String = "Loan entry", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tScrMst><ScrId>" & StrScrId & "</ScrId><ScrName>" & StrName & "</ScrName><TblName>SAM_tX</TblName><SchTxt/><KeyFlds>Id</KeyFlds><ApprvLvl>1</ApprvLvl><BaseTbl/><PrdID/><IsParent>false</IsParent></SAM_tScrMst>" &
                     "<TBLCONTROL><BrId/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_SCREEN", "evScrId", "SCR_SCREEN", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Returns only the message code of the reply.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrScrId As String, Optional ByVal StrName As String = "Loan entry") As String
        Return FnMsgCodes(New OM_ScreenMaster().FnSetToDB(FnScrReq(StrTag, StrUsr, StrScrId, StrName), "false")(1))
    End Function

    ''' <summary>
    ''' Sends an empty name, so any ScrName in the reply comes from stored data.
    ''' </summary>
    Private Function FnFetch(ByVal StrTag As String, ByVal StrScrId As String, Optional ByVal StrPKID As String = "") As String()
        Return New OM_ScreenMaster().FnFetchFrmDB(FnScrReq(StrTag, "MAKER", StrScrId, "", StrPKID))
    End Function

    Private Function FnScreen(ByVal StrCol As String, ByVal StrScrId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tScrMst"" WHERE ""ScrID"" = $1", StrScrId))
    End Function

    <Fact>
    Public Sub ANewScreenIsApprovedByASecondUserOnly()
        Assert.Equal("P006", FnSet("NC", "MAKER", StrScr & "a"))
        ' Saving the same id again answers V027, an empty id answers V013, and a view before
        ' approval answers P019.
        Assert.Equal("V027", FnSet("NC", "MAKER", StrScr & "a"))
        Assert.Equal("V013", FnSet("NC", "MAKER", ""))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrScr & "a")(1)))
        ' The maker's approval answers Prc008. CHECKER's approval answers P003 and sets Approve to
        ' "Y".
        Assert.Equal("Prc008", FnSet("A", "MAKER", StrScr & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrScr & "a"))
        Assert.Equal("Y", FnScreen("Approve", StrScr & "a"))
        Assert.Contains("<ScrName>Loan entry</ScrName>", FnFetch("V", StrScr & "a")(1))
    End Sub

    <Fact>
    Public Sub AModificationWaitsIsRejectedThenApprovedIntoHistory()
        FnSet("NC", "MAKER", StrScr & "b")
        FnSet("A", "CHECKER", StrScr & "b")
        Assert.Equal("P001", FnSet("MC", "MAKER", StrScr & "b", "Wrong"))
        ' M returns the pending copy with "Wrong". Rejecting it sets SendtoEdit back to "N", and M
        ' then shows the approved name again.
        Assert.Contains("<ScrName>Wrong</ScrName>", FnFetch("M", StrScr & "b")(1))
        Assert.Equal("P004", FnSet("R", "CHECKER", StrScr & "b", "Wrong"))
        Assert.Equal("N", FnScreen("SendtoEdit", StrScr & "b"))
        Assert.Contains("<ScrName>Loan entry</ScrName>", FnFetch("M", StrScr & "b")(1))
        ' After the approved change to "Loan closure", the newest history row, taken by max and
        ' cast to text, still holds "Loan entry".
        FnSet("MC", "MAKER", StrScr & "b", "Loan closure")
        FnSet("A", "CHECKER", StrScr & "b")
        Assert.Equal("Loan closure", FnScreen("ScrName", StrScr & "b"))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"")::text FROM ""SAM_tScrMst_H"" WHERE ""ScrID"" = $1", StrScr & "b"))
        Assert.Contains("<ScrName>Loan entry</ScrName>", FnFetch("H", StrScr & "b", StrHist)(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheScreen()
        Assert.Equal("P005", FnSet("NF", "MAKER", StrScr & "c", "Draft"))
        ' Drafts are keyed by the screen id. The G fetch sends an empty id, so ScrName "Draft"
        ' comes from the draft.
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrScr & "c"))
        Assert.Contains("<ScrName>Draft</ScrName>", FnFetch("G", "", StrPKID)(1))
        FnSet("NC", "MAKER", StrScr & "c")
        ' Delete removes the row, so M then answers V017 and a second delete answers "0" with
        ' E001.
        Assert.Equal("P002", FnMsgCodes(New OM_ScreenMaster().FnDeleteFrmDB(FnScrReq("D", "MAKER", StrScr & "c"))(1)))
        Assert.Null(FnScreen("ScrID", StrScr & "c"))
        Assert.Equal("V017", FnMsgCodes(FnFetch("M", StrScr & "c")(1)))
        Dim StrRet() As String = New OM_ScreenMaster().FnDeleteFrmDB(FnScrReq("D", "MAKER", StrScr & "c"))
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub
End Class
