Imports WELNONO.SAM.OM
''' <summary>
''' The role rights screen, each call as the start makes it. The user rights screen runs the same
''' facts (UserPrivilagesTests inherits them), naming its screen, tables and holders.
''' </summary>
Public Class RolePrivilagesTests
    ''' <summary>
    ''' Runs before each test. Every call goes through the overridable members, so a derived class
    ''' adds its own holders instead of roles.
    ''' </summary>
    Public Sub New()
        For Each StrSfx As String In {"a", "b", "c", "d", "e"}
            FnAddHolder(StrHolder(StrSfx))
        Next
    End Sub

    ''' <summary>The rights' table (its operations and history are named after it) and the holder's column.</summary>
    Protected Overridable ReadOnly Property StrTbl As String
        Get
            Return "SAM_tRolePrvlg"
        End Get
    End Property
    ''' <summary>
    ''' The table whose OprtnId rows FnOprtns lists and the delete test checks.
    ''' </summary>
    Protected Overridable ReadOnly Property StrOprtnTbl As String
        Get
            Return "SAM_tRoleMnuOprtn"
        End Get
    End Property
    ''' <summary>
    ''' Used both as the element name in the request and as the column name in SQL.
    ''' </summary>
    Protected Overridable ReadOnly Property StrHolderCol As String
        Get
            Return "UserRoleId"
        End Get
    End Property

    ''' <summary>The holder of the suffix given, and its row.</summary>
    Protected Overridable Function StrHolder(ByVal StrSfx As String) As String
        ' For example, suffix "a" gives "RP" + StrRun + "a".
        Return "RP" & StrRun & StrSfx
    End Function
    Protected Overridable Sub FnAddHolder(ByVal StrId As String)
        ' ON CONFLICT DO NOTHING lets the per-test constructor run again when the role row already
        ' exists.
        FnSql("INSERT INTO ""SAM_tRole"" (""UsrRoleID"", ""Description"") VALUES ($1, 'Test role') ON CONFLICT DO NOTHING", StrId)
    End Sub

    ''' <summary>The screen's calls as the start makes them.</summary>
    Protected Overridable Function FnSetToDB(ByVal StrXml As String) As String()
        ' The save takes False as a second argument; the fetch and delete calls take only the XML.
        Return New OM_RolePrivilages().FnSetToDB(StrXml, False)
    End Function
    Protected Overridable Function FnFetchFrmDB(ByVal StrXml As String) As String()
        Return New OM_RolePrivilages().FnFetchFrmDB(StrXml)
    End Function
    Protected Overridable Function FnDeleteFrmDB(ByVal StrXml As String) As String()
        Return New OM_RolePrivilages().FnDeleteFrmDB(StrXml)
    End Function
    Protected Overridable Function FnEnt(ByVal StrTag As String, ByVal StrUsr As String) As String()
        ' Event name and value pairs that FnReq reads in order; StrTag goes into evOprtnTag.
        Return {"evUsrId", StrUsr, "evMnuId", "M_ROLEPRV", "evScrId", "SCR_ROLEPRV", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag}
    End Function

    Protected Function FnPrvReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrHolderId As String, Optional ByVal StrOprtns As String = "V~View|M~Modify", Optional ByVal StrPKID As String = "", Optional ByVal StrMnuId As String = "M_BANK") As String
        ' StrOprtns is sent as written, for example "V~View|M~Modify". MnuId defaults to M_BANK.
        Return FnReq("<" & StrTbl & "><" & StrHolderCol & ">" & StrHolderId & "</" & StrHolderCol & "><MnuId>" & StrMnuId & "</MnuId><MnuName/><BrId/><TreeControl_TreeData/><OprtnNew_AssignValueApplicable/>" &
                     "<OprtnNew_AssignValueAvailable>" & StrOprtns & "</OprtnNew_AssignValueAvailable><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></" & StrTbl & ">", FnEnt(StrTag, StrUsr))
    End Function

    Protected Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrHolderId As String, Optional ByVal StrOprtns As String = "V~View|M~Modify") As String
        Return FnMsgCodes(FnSetToDB(FnPrvReq(StrTag, StrUsr, StrHolderId, StrOprtns))(1))
    End Function

    Protected Function FnFetch(ByVal StrTag As String, ByVal StrHolderId As String, Optional ByVal StrPKID As String = "", Optional ByVal StrBy As String = "MAKER") As String()
        ' Fetches send no operations, so any operations in the answer come from stored or pending
        ' data.
        Return FnFetchFrmDB(FnPrvReq(StrTag, StrBy, StrHolderId, "", StrPKID))
    End Function

    Protected Function FnOprtns(ByVal StrHolderId As String) As String
        ' Joins the holder's OprtnId values in order with "|". Saving "V~View|M~Modify" gives
        ' "M|V", so only the part before "~" is stored, sorted.
        Return CStr(FnSql("SELECT string_agg(""OprtnId"", '|' ORDER BY ""OprtnId"") FROM """ & StrOprtnTbl & """ WHERE """ & StrHolderCol & """ = $1", StrHolderId))
    End Function

    <Fact>
    Public Sub NewRightsCountOnceASecondUserApprovesThem()
        ' A tag N fetch lists all six applicable operations sorted by ID. The save stores M and V
        ' with Approve N.
        Assert.Contains("<OprtnNew_AssignValueApplicable>A~Approve|D~Delete|M~Modify|N~New|R~Reject|V~View</OprtnNew_AssignValueApplicable>", FnFetch("N", StrHolder("a"))(1))
        Assert.Equal("P006", FnSet("NC", "MAKER", StrHolder("a")))
        Assert.Equal("M|V", FnOprtns(StrHolder("a")))
        Assert.Equal("N", CStr(FnSql("SELECT ""Approve"" FROM """ & StrTbl & """ WHERE """ & StrHolderCol & """ = $1", StrHolder("a"))))
        Assert.Equal("V040", FnSet("A", "MAKER", StrHolder("a")))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrHolder("a")))
        ' After approval, tag V returns the available operations sorted as "M~Modify|V~View" and
        ' fills the menu name.
        Dim StrRet As String = FnFetch("V", StrHolder("a"))(1)
        Assert.Contains("<OprtnNew_AssignValueAvailable>M~Modify|V~View</OprtnNew_AssignValueAvailable>", StrRet)
        Assert.Contains("<MnuName>Bank settings</MnuName>", StrRet)
    End Sub

    <Fact>
    Public Sub TheFetchChecksTheHolderMenuAndRecord()
        ' An unknown holder answers V031. Tag M with no rights saved answers V017. After a save,
        ' tag N answers V027 and tag V, before approval, answers P019.
        Assert.Equal("V031", FnMsgCodes(FnFetch("N", "NOHOLDER" & StrRun)(1)))
        Assert.Equal("V017", FnMsgCodes(FnFetch("M", StrHolder("b"))(1)))
        FnSet("NC", "MAKER", StrHolder("b"))
        Assert.Equal("V027", FnMsgCodes(FnFetch("N", StrHolder("b"))(1)))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrHolder("b"))(1)))
    End Sub

    <Fact>
    Public Sub AChangeWaitsIsRejectedThenApprovedIntoHistory()
        FnSet("NC", "MAKER", StrHolder("c"))
        FnSet("A", "CHECKER", StrHolder("c"))
        ' The MC value "N|M|V" has no names, and tag M echoes it as sent.
        Assert.Equal("P001", FnSet("MC", "MAKER", StrHolder("c"), "N|M|V"))
        Assert.Contains("<OprtnNew_AssignValueAvailable>N|M|V</OprtnNew_AssignValueAvailable>", FnFetch("M", StrHolder("c"))(1))
        ' A reject answers P004, keeps "M|V" and leaves no pending row under holder|M_BANK.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrHolder("c"), "N|M|V"))
        Assert.Equal("M|V", FnOprtns(StrHolder("c")))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrHolder("c") & "|M_BANK"))
        FnSet("MC", "MAKER", StrHolder("c"), "A|V")
        FnSet("A", "CHECKER", StrHolder("c"), "A|V")
        Assert.Equal("A|V", FnOprtns(StrHolder("c")))
        ' After "A|V" is approved, the newest history row still holds the earlier
        ' "M~Modify|V~View".
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"")::text FROM """ & StrTbl & "_H"" WHERE """ & StrHolderCol & """ = $1", StrHolder("c")))
        Assert.Contains("<OprtnNew_AssignValueAvailable>M~Modify|V~View</OprtnNew_AssignValueAvailable>", FnFetch("H", StrHolder("c"), StrHist)(1))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheRights()
        ' The draft for M_DATASRC is keyed by holder|M_DATASRC, and tag G brings its MnuId back.
        Assert.Equal("P005", FnMsgCodes(FnSetToDB(FnPrvReq("NF", "MAKER", StrHolder("d"), "V", "", "M_DATASRC"))(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrHolder("d") & "|M_DATASRC"))
        Assert.Contains("<MnuId>M_DATASRC</MnuId>", FnFetch("G", "", StrPKID)(1))
        ' Rights are saved before the delete, which answers P002 and leaves no operation rows for
        ' the holder.
        FnSet("NC", "MAKER", StrHolder("d"))
        Assert.Equal("P002", FnMsgCodes(FnDeleteFrmDB(FnPrvReq("D", "MAKER", StrHolder("d")))(1)))
        Assert.Null(FnSql("SELECT ""OprtnId"" FROM """ & StrOprtnTbl & """ WHERE """ & StrHolderCol & """ = $1", StrHolder("d")))
    End Sub

    <Fact>
    Public Sub ASaveThatTheDatabaseRefusesThrows()
        ' An operation ID longer than the column allows makes the save throw rather than answer a
        ' code.
        Assert.ThrowsAny(Of Exception)(Function() FnSetToDB(FnPrvReq("NC", "MAKER", StrHolder("b"), "TOOLONGOPRTN~X", "", "M_MENU")))
    End Sub

    ' The facts below are the role rights screen's own; the user rights screen skips them.
    <Fact>
    Public Sub ANewRecordUnderAParentMenuWaitsOnce()
        ' Checks the exact type, so a derived test class returns early and the fact passes for it
        ' without running.
        If Me.GetType IsNot GetType(RolePrivilagesTests) Then Return
        ' With ParentMnuId set to M_SAM, a new save answers "-1" and leaves exactly one
        ' SAM_tUnAuth row under holder|M_MENU.
        Assert.Equal("-1", New OM_RolePrivilages With {.ParentMnuId = "M_SAM"}.FnSetToDB(FnPrvReq("NC", "MAKER", StrHolder("a"), "V", "", "M_MENU"), False)(0))
        Assert.Equal(1L, FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrHolder("a") & "|M_MENU"))
    End Sub

    <Fact>
    Public Sub AFailedSaveAnswersFailureAndAnApprovalAppliesThePendingChange()
        If Me.GetType IsNot GetType(RolePrivilagesTests) Then Return
        ' Holder e has no rights yet: the delete answers "0" with E001, the MC answers E001, and
        ' no pending row is left.
        Dim StrRet() As String = FnDeleteFrmDB(FnPrvReq("D", "MAKER", StrHolder("e")))
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal("E001", FnSet("MC", "MAKER", StrHolder("e")))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrHolder("e") & "|M_BANK"))
        ' After an NC with N~New, a second NC answers "0" with E001.
        FnSet("NC", "MAKER", StrHolder("e"), "N~New")
        StrRet = FnSetToDB(FnPrvReq("NC", "MAKER", StrHolder("e")))
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        ' The approval sends D~Delete but answers P003 and stores only N, so what gets applied is
        ' the pending values, not the ones in the approval request.
        Assert.Equal("P003", FnSet("A", "CHECKER", StrHolder("e"), "D~Delete"))
        Assert.Equal("N", FnOprtns(StrHolder("e")))
    End Sub

    <Fact>
    Public Sub APendingChangeWhoseRightsAreGoneIsNeitherRejectedNorApproved()
        If Me.GetType IsNot GetType(RolePrivilagesTests) Then Return
        ' Writes a pending MC row straight into SAM_tUnAuth for M_MENU, where holder c has no
        ' stored rights.
        FnSql("INSERT INTO ""SAM_tUnAuth"" (""MnuId"", ""TblVal"", ""ScreenXml"", ""CrtdBy"") VALUES ('M_ROLEPRV', $1, $2, 'MAKER')", StrHolder("c") & "|M_MENU", FnPrvReq("MC", "MAKER", StrHolder("c"), "V", "", "M_MENU"))
        ' With no stored rights behind the pending row, a reject answers E001 and an approval
        ' answers E014, both with status "0".
        Dim StrRet() As String = FnSetToDB(FnPrvReq("R", "CHECKER", StrHolder("c"), "V", "", "M_MENU"))
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        StrRet = FnSetToDB(FnPrvReq("A", "CHECKER", StrHolder("c"), "V", "", "M_MENU"))
        Assert.Equal({"0", "E014"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub
End Class
