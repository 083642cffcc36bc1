Imports WELNONO.SAM.OM
''' <summary>The menu screen, each call as the start makes it.</summary>
Public Class MenuMasterTests
    ''' <summary>
    ''' Menu ids in this class are "MM" plus the run value, and each test adds its own letter (a, z,
    ''' b, c, d, e, v), so no two tests touch the same menu row.
    ''' </summary>
    Private ReadOnly StrMnu As String = "MM" & StrRun

    ''' <summary>
    ''' Builds the menu screen request. Id, name, operations and parent (HLevel) come from the
    ''' arguments, and the other fields are fixed. Operations are code~label pairs joined by "|".
    ''' StrPKID fills HDU_PK_ID, which the history (H) and draft (G) fetches use to pick their row.
    ''' The entity menu is always M_MENU, which one test rewrites to use another menu's approval
    ''' setting.
    ''' </summary>
    Private Function FnMnuReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrMnuId As String, Optional ByVal StrName As String = "Loans", Optional ByVal StrOprtns As String = "N~New|M~Modify", Optional ByVal StrParent As String = "M_SAM", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tMenu><MnuId>" & StrMnuId & "</MnuId><MnuName>" & StrName & "</MnuName><HLevel>" & StrParent & "</HLevel><MnuType>S</MnuType><ScrId/><ProgramName/><HelpPath/><MenuSlNo>9</MenuSlNo><Acronym/><BrId/>" &
                     "<ApprvLvls>1</ApprvLvls><IsHistory>Y</IsHistory><New_AssignValueAvailable>" & StrOprtns & "</New_AssignValueAvailable><New_AssignValueApplicable/><TreeValue_TreeData/>" &
                     "<TreeValue_TreeValue>&lt;TREE&gt;&lt;NODE value=""M_SAM##M""/&gt;&lt;/TREE&gt;</TreeValue_TreeValue><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID><IsParent>false</IsParent></SAM_tMenu>",
                     "evUsrId", StrUsr, "evMnuId", "M_MENU", "evScrId", "SCR_MENU", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Saves with "false" as FnSetToDB's second argument and keeps only the message codes of
    ''' element 1, so callers compare codes and not the status in element 0.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrMnuId As String, Optional ByVal StrName As String = "Loans", Optional ByVal StrOprtns As String = "N~New|M~Modify", Optional ByVal StrParent As String = "M_SAM") As String
        Return FnMsgCodes(New OM_MenuMaster().FnSetToDB(FnMnuReq(StrTag, StrUsr, StrMnuId, StrName, StrOprtns, StrParent), "false")(1))
    End Function

    ''' <summary>
    ''' The column is cast to text so every result compares as a string. The column name is spliced
    ''' into the quoted identifier, while the id goes in as $1.
    ''' </summary>
    Private Function FnMenu(ByVal StrCol As String, ByVal StrMnuId As String) As String
        Return CStr(FnSql("SELECT """ & StrCol & """::text FROM ""SAM_tMenu"" WHERE ""MnuId"" = $1", StrMnuId))
    End Function

    <Fact>
    Public Sub ANewMenuJoinsTheTreeOnceASecondUserApprovesIt()
        ' The first NC save gives P006, and a second NC save of the same id gives V027.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrMnu & "a"))
        Assert.Equal("V027", FnSet("NC", "MAKER", StrMnu & "a"))
        ' The page is searched after &quot; is turned back into quotes. Before approval, the new
        ' id is not a node id in the tree.
        Assert.DoesNotContain("id=""" & StrMnu & "a""", New OM_MenuMaster().FnInitPage(FnMnuReq("N", "MAKER", ""))(1).Replace("&quot;", """"))
        ' The maker's own approval gives Prc008. Only CHECKER's approval gives P003 and sets
        ' Approve to Y.
        Assert.Equal("Prc008", FnSet("A", "MAKER", StrMnu & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrMnu & "a"))
        Assert.Equal("Y", FnMenu("Approve", StrMnu & "a"))
        ' After approval the tree holds a node whose value joins the id, the parent M_SAM and the
        ' type S with "#".
        Assert.Contains("value=""" & StrMnu & "a#M_SAM#S""", New OM_MenuMaster().FnInitPage(FnMnuReq("N", "MAKER", ""))(1).Replace("&quot;", """"))
        ' Two operation rows match the two pairs of the default N~New|M~Modify.
        Assert.Equal(2L, CLng(FnSql("SELECT count(*) FROM ""SAM_tMnuOprtn"" WHERE ""MnuId"" = $1", StrMnu & "a")))
    End Sub

    <Fact>
    Public Sub AMenuSavedWhereNoApprovalIsNeededIsStoredApprovedByAuto()
        ' A bare menu row, with only an id, is inserted, and the request's entity menu is
        ' rewritten from M_MENU to it. The save then takes its approval rule from that row, and
        ' the approver is stored as AUTO.
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"") VALUES ($1)", "MA" & StrRun)
        Assert.Equal("P006", FnMsgCodes(New OM_MenuMaster().FnSetToDB(FnMnuReq("NC", "MAKER", StrMnu & "z").Replace(">M_MENU<", ">MA" & StrRun & "<"), "false")(1)))
        Assert.Equal("AUTO", FnMenu("LstApprvdBy", StrMnu & "z"))
    End Sub

    <Fact>
    Public Sub TheChecksStopAMenuWithoutNameOrParent()
        ' An empty name gives V013. A parent that is no menu gives V031.
        Assert.Equal("V013", FnSet("NC", "MAKER", StrMnu & "b", ""))
        Assert.Equal("V031", FnSet("NC", "MAKER", StrMnu & "b", "Loans", "N", "NOPARENT"))
        ' A modify fetch of an unknown id gives V017, and a fetch of the root M_SAM gives V041.
        Assert.Equal("V017", FnMsgCodes(New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("M", "MAKER", StrMnu & "none"))(1)))
        Assert.Equal("V041", FnMsgCodes(New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("M", "MAKER", "M_SAM"))(1)))
    End Sub

    <Fact>
    Public Sub ANewEntryOffersTheOperationsNotYetChosen()
        Dim StrRet() As String = New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("N", "MAKER", StrMnu & "c", "Loans", "N~New"))
        Assert.Contains("<HLevel>M_SAM</HLevel>", StrRet(1))
        ' With N~New chosen, the applicable list holds the other codes, ordered by code: A, D, M,
        ' R and V.
        Assert.Contains("<New_AssignValueApplicable>A~Approve|D~Delete|M~Modify|R~Reject|V~View</New_AssignValueApplicable>", StrRet(1))
    End Sub

    <Fact>
    Public Sub AModificationWaitsIsRejectedOrApprovedIntoHistory()
        ' The menu is created and approved first, so the MC below modifies an approved row.
        FnSet("NC", "MAKER", StrMnu & "d")
        FnSet("A", "CHECKER", StrMnu & "d")
        ' The modification gives P001 and waits: the fetch shows record status U.
        Assert.Equal("P001", FnSet("MC", "MAKER", StrMnu & "d", "Wrong", "N"))
        Assert.Contains("<evRecStatus>U</evRecStatus>", New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("M", "MAKER", StrMnu & "d"))(1))
        ' CHECKER's rejection gives P004, sets SendtoEdit to N and removes the SAM_tUnAuth entry
        ' keyed by the menu id.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrMnu & "d", "Wrong", "N"))
        Assert.Equal("N", FnMenu("SendtoEdit", StrMnu & "d"))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrMnu & "d"))
        ' The second modification is approved, and the V fetch shows its name and operations. The
        ' newest history row keeps the earlier operations, ordered by code as M~Modify|N~New.
        FnSet("MC", "MAKER", StrMnu & "d", "Loans and advances", "N~New|V~View")
        FnSet("A", "CHECKER", StrMnu & "d")
        Dim StrRet As String = New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("V", "MAKER", StrMnu & "d"))(1)
        Assert.Contains("<MnuName>Loans and advances</MnuName>", StrRet)
        Assert.Contains("<New_AssignValueAvailable>N~New|V~View</New_AssignValueAvailable>", StrRet)
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"")::text FROM ""SAM_tMenu_H"" WHERE ""MnuId"" = $1", StrMnu & "d"))
        ' The history key travels in HDU_PK_ID as FnMnuReq's last argument, with the other
        ' optional fields left blank.
        Assert.Contains("<New_AssignValueAvailable>M~Modify|N~New</New_AssignValueAvailable>", New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("H", "MAKER", StrMnu & "d", "", "", "", StrHist))(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheMenu()
        ' Tag NF keeps a draft (P005), which is found in SAM_tDraft by its TblVal, the run-unique
        ' menu name.
        Assert.Equal("P005", FnSet("NF", "MAKER", StrMnu & "e", "Draft" & StrRun))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", "Draft" & StrRun))
        ' A G fetch with the draft key returns the drafted menu id, although the request's own id
        ' is empty.
        Assert.Contains("<MnuId>" & StrMnu & "e</MnuId>", New OM_MenuMaster().FnFetchFrmDB(FnMnuReq("G", "MAKER", "", "", "", "", StrPKID))(1))
        FnSet("NC", "MAKER", StrMnu & "e")
        ' Delete gives P002, and FnMenu then returns Nothing for the removed row.
        Assert.Equal("P002", FnMsgCodes(New OM_MenuMaster().FnDeleteFrmDB(FnMnuReq("D", "MAKER", StrMnu & "e"))(1)))
        Assert.Null(FnMenu("MnuId", StrMnu & "e"))
    End Sub

    <Fact>
    Public Sub AModificationThatFailsItsChecksIsNotReportedSaved()
        FnSet("NC", "MAKER", StrMnu & "v")
        ' Both elements are kept: a modification that fails its checks returns status "0" together
        ' with V013.
        Dim StrRet() As String = New OM_MenuMaster().FnSetToDB(FnMnuReq("MC", "MAKER", StrMnu & "v", ""), "false")
        Assert.Equal("0", StrRet(0))
        Assert.Equal("V013", FnMsgCodes(StrRet(1)))
    End Sub
End Class
