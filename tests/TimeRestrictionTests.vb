''' <summary>The menu and user time restriction screens, each call as the start makes it.</summary>
Public Class TimeRestrictionTests
    ''' <summary>
    ''' Menu keys carry the run suffix so rows left by an earlier run never clash with this one;
    ''' each test then appends its own letter (a to d) and so works on a menu that no other test
    ''' touches.
    ''' </summary>
    Private ReadOnly StrMnu As String = "MT" & StrRun
    ''' <summary>
    ''' User keys use the same scheme; the suffixes "", "m" and "s" each belong to one of the three
    ''' user restriction tests.
    ''' </summary>
    Private ReadOnly StrUsr As String = "UT" & StrRun
    ''' <summary>
    ''' The grid is held already escaped (&amp;lt; and &amp;gt;) because it travels as the text of
    ''' Address_GrdXml inside the request XML, not as child elements; it holds one window, 09:00 to
    ''' 13:00.
    ''' </summary>
    Private Const StrDay As String = "&lt;GRID&gt;&lt;W FromTime=""09:00"" ToTime=""13:00""/&gt;&lt;/GRID&gt;"
    ''' <summary>
    ''' A second window that does not overlap the first, used as the modified value, so that the
    ''' tests can tell the old window from the new one by looking for "14:00".
    ''' </summary>
    Private Const StrEve As String = "&lt;GRID&gt;&lt;W FromTime=""14:00"" ToTime=""18:00""/&gt;&lt;/GRID&gt;"

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this seeding runs before each one; ON
    ''' CONFLICT DO NOTHING makes the repeated inserts harmless.
    ''' </summary>
    Public Sub New()
        For Each StrSfx As String In {"a", "b", "c", "d"}
            ' Menus a to d must exist beforehand, because a menu that was never seeded is refused
            ' with V031 in the refusal test.
            FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"", ""MnuName"") VALUES ($1, 'Test menu') ON CONFLICT DO NOTHING", StrMnu & StrSfx)
        Next
        For Each StrSfx As String In {"", "m", "s"}
            FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"") VALUES ($1, 'Test user') ON CONFLICT DO NOTHING", StrUsr & StrSfx)
        Next
    End Sub

    ''' <summary>
    ''' HDU_PK_ID carries the PKID that the U, H and G fetches use to find a pending, history or
    ''' draft record. evOprtnTag picks the operation (NC, MC, A, R or NF for saves; V, U, H or G for
    ''' fetches, as the tests use them), and evDateTime is the run suffix.
    ''' </summary>
    Private Function FnStReq(ByVal StrTag As String, ByVal StrUser As String, ByVal StrMenu As String, Optional ByVal StrGrid As String = StrDay, Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tScrTimeRstrctHdr><Menu_Id>" & StrMenu & "</Menu_Id><DMenu_Id/><IsParent>false</IsParent></SAM_tScrTimeRstrctHdr><SAM_tScrTimeRstrctGrd><Address_GrdXml>" & StrGrid & "</Address_GrdXml></SAM_tScrTimeRstrctGrd>" &
                     "<TBLCONTROL><HdnOprBrId/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUser, "evMnuId", "M_STREST", "evScrId", "S_STREST", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Only the message codes of the answer's second element are returned, for example "P006", so
    ''' each test compares a single string.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUser As String, ByVal StrMenu As String, Optional ByVal StrGrid As String = StrDay) As String
        Return FnMsgCodes(New SAM.OM.OM_STRestriction().FnSetToDB(FnStReq(StrTag, StrUser, StrMenu, StrGrid), "false")(1))
    End Function

    ''' <summary>
    ''' The column name is placed in the SQL text itself, because only values can be bound as $1;
    ''' the header row is looked up by menu.
    ''' </summary>
    Private Function FnHdr(ByVal StrCol As String, ByVal StrMenu As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tScrTimeRstrctHdr"" WHERE ""Menu_Id"" = $1", StrMenu))
    End Function

    <Fact>
    Public Sub ANewRestrictionIsApprovedByAnotherUserOnly()
        ' The maker's new restriction is stored with Approve = N. The same user's approval is
        ' refused with V040, and only a second user's approval sets Y and leaves no SAM_tUnAuth
        ' entry under the menu's key.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrMnu & "a"))
        Assert.Equal("N", FnHdr("Approve", StrMnu & "a"))
        Assert.Equal("V040", FnSet("A", "MAKER", StrMnu & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrMnu & "a"))
        Assert.Equal("Y", FnHdr("Approve", StrMnu & "a"))
        Assert.Equal(0L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrMnu & "a")))
    End Sub

    <Fact>
    Public Sub BadWindowsDuplicatesAndUnknownMenusAreRefused()
        ' A window that ends before it starts (19:00 to 08:00) gives V002, and a window with no
        ' ToTime gives V013.
        Assert.Equal("V002", FnSet("NC", "MAKER", StrMnu & "b", "&lt;GRID&gt;&lt;W FromTime=""19:00"" ToTime=""08:00""/&gt;&lt;/GRID&gt;"))
        Assert.Equal("V013", FnSet("NC", "MAKER", StrMnu & "b", "&lt;GRID&gt;&lt;W FromTime=""19:00""/&gt;&lt;/GRID&gt;"))
        ' The "NO" prefix names a menu that was never seeded.
        Assert.Equal("V031", FnSet("NC", "MAKER", "NO" & StrMnu))
        ' Modifying with MC, and a GC request with HDU_PK_ID 0, both answer E001 while the menu
        ' has no restriction yet.
        Assert.Equal("E001", FnSet("MC", "MAKER", StrMnu & "b"))
        Assert.Equal("E001", FnMsgCodes(New SAM.OM.OM_STRestriction().FnSetToDB(FnStReq("GC", "MAKER", StrMnu & "b", StrDay, "0"), "false")(1)))
        ' The first new restriction for menu b is accepted; the same request sent again is refused
        ' with V027.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrMnu & "b"))
        Assert.Equal("V027", FnSet("NC", "MAKER", StrMnu & "b"))
    End Sub

    <Fact>
    Public Sub AModificationWaitsForApprovalAndTheOldWindowsGoToTheHistory()
        ' The menu is created and approved first so that the modification has an approved record
        ' to change; the codes of these two calls are not checked.
        FnSet("NC", "MAKER", StrMnu & "c")
        FnSet("A", "CHECKER", StrMnu & "c")
        ' A modification answers P001 and only sets SendToEdit = Y on the header; the detail keeps
        ' 09:00 until someone approves.
        Assert.Equal("P001", FnSet("MC", "MAKER", StrMnu & "c", StrEve))
        Assert.Equal("Y", FnHdr("SendToEdit", StrMnu & "c"))
        ' The first rejection gives P004 and clears SendToEdit. A second rejection finds nothing
        ' pending and gives E001, and the detail still holds 09:00.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrMnu & "c", StrEve))
        Assert.Equal("E001", FnSet("R", "CHECKER", StrMnu & "c", StrEve))
        Assert.Equal("N", FnHdr("SendToEdit", StrMnu & "c"))
        Assert.Equal("09:00", CStr(FnSql("SELECT ""FromTime"" FROM ""SAM_tScrTimeRstrctDtl"" WHERE ""Menu_Id"" = $1", StrMnu & "c")))
        ' Two modifications in a row still leave exactly one SAM_tUnAuth entry for the menu.
        FnSet("MC", "MAKER", StrMnu & "c", StrEve)
        FnSet("MC", "MAKER", StrMnu & "c", StrEve)
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrMnu & "c")))
        ' The pending entry's PKID, passed as HDU_PK_ID with tag U, lets the checker see the
        ' proposed 14:00 window before approving it.
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrMnu & "c"))
        Assert.Contains("14:00", New SAM.OM.OM_STRestriction().FnFetchFrmDB(FnStReq("U", "CHECKER", StrMnu & "c", "", StrPKID))(1))
        ' Approval moves 14:00 into the detail. The menu's highest HistPKID then brings back the
        ' replaced 09:00 window through an H fetch.
        Assert.Equal("P003", FnSet("A", "CHECKER", StrMnu & "c"))
        Assert.Equal("14:00", CStr(FnSql("SELECT ""FromTime"" FROM ""SAM_tScrTimeRstrctDtl"" WHERE ""Menu_Id"" = $1", StrMnu & "c")))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tScrTimeRstrctHist"" WHERE ""Menu_Id"" = $1", StrMnu & "c"))
        Assert.Contains("09:00", New SAM.OM.OM_STRestriction().FnFetchFrmDB(FnStReq("H", "CHECKER", StrMnu & "c", "", StrHist))(1))
        ' The rows under a pending modification are deleted directly (detail first, then header),
        ' and approving that modification then answers E001.
        FnSet("MC", "MAKER", StrMnu & "c")
        FnSql("DELETE FROM ""SAM_tScrTimeRstrctDtl"" WHERE ""Menu_Id"" = $1", StrMnu & "c")
        FnSql("DELETE FROM ""SAM_tScrTimeRstrctHdr"" WHERE ""Menu_Id"" = $1", StrMnu & "c")
        Assert.Equal("E001", FnSet("A", "CHECKER", StrMnu & "c"))
    End Sub

    <Fact>
    Public Sub TheViewShowsApprovedRestrictionsOnly()
        ' Before approval the V fetch answers "0" with P019; after approval it answers "-1" and
        ' the approved 13:00 window.
        FnSet("NC", "MAKER", StrMnu & "d")
        Dim StrRet() As String = New SAM.OM.OM_STRestriction().FnFetchFrmDB(FnStReq("V", "CHECKER", StrMnu & "d", ""))
        Assert.Equal({"0", "P019"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        FnSet("A", "CHECKER", StrMnu & "d")
        StrRet = New SAM.OM.OM_STRestriction().FnFetchFrmDB(FnStReq("V", "CHECKER", StrMnu & "d", ""))
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("13:00", StrRet(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackByItsPKID()
        ' The menu "DRAFT" plus the run suffix was never seeded, yet NF answers P005. The newest
        ' SAM_tDraft PKID for it, fetched with G and an empty menu, returns that menu id.
        Assert.Equal("P005", FnSet("NF", "MAKER", "DRAFT" & StrRun))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", "DRAFT" & StrRun))
        Dim StrRet() As String = New SAM.OM.OM_STRestriction().FnFetchFrmDB(FnStReq("G", "MAKER", "", "", StrPKID))
        Assert.Contains("<Menu_Id>DRAFT" & StrRun & "</Menu_Id>", StrRet(1))
    End Sub

    ''' <summary>
    ''' Builds the same request shape as the menu screen, keyed by UsrId with AllowHolidayAccess
    ''' (default "Y"); the grid here is always the 09:00 to 13:00 one, and evUsrBrwLang and the PKID
    ''' are not sent.
    ''' </summary>
    Private Function FnUtReq(ByVal StrTag As String, ByVal StrUser As String, ByVal StrKey As String, Optional ByVal StrHol As String = "Y") As String
        Return FnReq("<SAM_tUsrTimeRstrct_h><UsrId>" & StrKey & "</UsrId><DUsrId/><AllowHolidayAccess>" & StrHol & "</AllowHolidayAccess></SAM_tUsrTimeRstrct_h><SAM_tUsrTimeRstrctGrd><Address_GrdXml>" & StrDay & "</Address_GrdXml></SAM_tUsrTimeRstrctGrd>" &
                     "<TBLCONTROL><HdnOprBrId/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>", "evUsrId", StrUser, "evMnuId", "M_UTREST", "evScrId", "S_UTREST", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Saves through OMUTRestriction and returns only the answer's message codes.
    ''' </summary>
    Private Function FnUtSet(ByVal StrTag As String, ByVal StrUser As String, ByVal StrKey As String, Optional ByVal StrHol As String = "Y") As String
        Return FnMsgCodes(New SAM.OM.OMUTRestriction().FnSetToDB(FnUtReq(StrTag, StrUser, StrKey, StrHol), "false")(1))
    End Function

    <Fact>
    Public Sub AUserRestrictionNeedsAKnownUserAndIsApproved()
        ' An unknown user gives V031, and MC or GC before any restriction exists gives E001.
        Assert.Equal("V031", FnUtSet("NC", "MAKER", "NO" & StrUsr))
        Assert.Equal("E001", FnUtSet("MC", "MAKER", StrUsr))
        Assert.Equal("E001", FnUtSet("GC", "MAKER", StrUsr))
        ' After approval, Approve and AllowHolidayAccess joined by || read "YY", and the M fetch
        ' fills DUsrId with the seeded name "Test user".
        Assert.Equal("P006", FnUtSet("NC", "MAKER", StrUsr))
        Assert.Equal("P003", FnUtSet("A", "CHECKER", StrUsr))
        Assert.Equal("YY", CStr(FnSql("SELECT ""Approve"" || ""AllowHolidayAccess"" FROM ""SAM_tUsrTimeRstrct_h"" WHERE ""UsrId"" = $1", StrUsr)))
        Assert.Contains("<DUsrId>Test user</DUsrId>", New SAM.OM.OMUTRestriction().FnFetchFrmDB(FnUtReq("M", "CHECKER", StrUsr))(1))
    End Sub

    <Fact>
    Public Sub AUserRestrictionChangeWaitsOnceForApproval()
        ' The modification turns holiday access to N. Sending it twice still leaves one pending
        ' entry under menu M_UTREST, and approval writes N.
        FnUtSet("NC", "MAKER", StrUsr & "m")
        FnUtSet("A", "CHECKER", StrUsr & "m")
        Assert.Equal("P001", FnUtSet("MC", "MAKER", StrUsr & "m", "N"))
        FnUtSet("MC", "MAKER", StrUsr & "m", "N")
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_UTREST' AND ""TblVal"" = $1", StrUsr & "m")))
        Assert.Equal("P003", FnUtSet("A", "CHECKER", StrUsr & "m"))
        Assert.Equal("N", CStr(FnSql("SELECT ""AllowHolidayAccess"" FROM ""SAM_tUsrTimeRstrct_h"" WHERE ""UsrId"" = $1", StrUsr & "m")))
        ' A rejection clears the pending change, so a second rejection answers E001.
        FnUtSet("MC", "MAKER", StrUsr & "m")
        FnUtSet("R", "CHECKER", StrUsr & "m")
        Assert.Equal("E001", FnUtSet("R", "CHECKER", StrUsr & "m"))
        ' The rows under a new pending change are deleted directly; the rejection that follows
        ' still leaves exactly one pending entry, as the count checks.
        FnUtSet("MC", "MAKER", StrUsr & "m")
        FnSql("DELETE FROM ""SAM_tUsrTimeRstrctDtl"" WHERE ""UsrId"" = $1", StrUsr & "m")
        FnSql("DELETE FROM ""SAM_tUsrTimeRstrct_h"" WHERE ""UsrId"" = $1", StrUsr & "m")
        FnUtSet("R", "CHECKER", StrUsr & "m")
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_UTREST' AND ""TblVal"" = $1", StrUsr & "m")))
    End Sub

    <Fact>
    Public Sub AUserRestrictionScreenSavesAChangeAfterAFailedOne()
        FnUtSet("NC", "MAKER", StrUsr & "s")
        FnUtSet("A", "CHECKER", StrUsr & "s")
        ' One OMUTRestriction instance is reused. After its failed MC for an unknown user (E001),
        ' its next MC for a real user must still answer "-1" and P001 and leave one pending entry.
        Dim objOM As New SAM.OM.OMUTRestriction()
        Assert.Equal("E001", FnMsgCodes(objOM.FnSetToDB(FnUtReq("MC", "MAKER", "NO" & StrUsr), "false")(1)))
        Dim StrRet() As String = objOM.FnSetToDB(FnUtReq("MC", "MAKER", StrUsr & "s", "N"), "false")
        Assert.Equal({"-1", "P001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = 'M_UTREST' AND ""TblVal"" = $1", StrUsr & "s")))
    End Sub

    <Fact>
    Public Sub AMissingUserRestrictionDraftIsAnsweredAsAFailure()
        ' This is a G fetch with an empty key and no PKID. The ?() index turns a missing answer
        ' into Nothing, so the assertion fails instead of throwing.
        Dim StrRet() As String = New SAM.OM.OMUTRestriction().FnFetchFrmDB(FnUtReq("G", "MAKER", ""))
        Assert.Equal("0", StrRet?(0))
    End Sub
End Class
