Imports WELNONO.SAM.OM

''' <summary>The user rights screen, each call as the start makes it: the role rights screen's facts on its own screen, tables and users, and a pending change.</summary>
Public Class UserPrivilagesTests
    Inherits RolePrivilagesTests

    ''' <summary>
    ''' These overrides run the role rights tests against the user rights tables, where the holder
    ''' column is UserId (the user table itself uses UsrId).
    ''' </summary>
    Protected Overrides ReadOnly Property StrTbl As String
        Get
            Return "SAM_tUsrPrvlg"
        End Get
    End Property
    Protected Overrides ReadOnly Property StrOprtnTbl As String
        Get
            Return "SAM_tUsrMnuOprtn"
        End Get
    End Property
    Protected Overrides ReadOnly Property StrHolderCol As String
        Get
            Return "UserId"
        End Get
    End Property

    Protected Overrides Function StrHolder(ByVal StrSfx As String) As String
        ' Holder IDs are "UP" plus StrRun plus a suffix, so each test's user is its own.
        Return "UP" & StrRun & StrSfx
    End Function
    Protected Overrides Sub FnAddHolder(ByVal StrId As String)
        ' ON CONFLICT DO NOTHING lets a test add a holder that already exists.
        FnSql("INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"") VALUES ($1, 'Rights user') ON CONFLICT DO NOTHING", StrId)
    End Sub

    Protected Overrides Function FnSetToDB(ByVal StrXml As String) As String()
        ' The user rights object is passed Boolean False where the other screens' objects get the
        ' string "false".
        Return New OM_UserPrivilages().FnSetToDB(StrXml, False)
    End Function
    Protected Overrides Function FnFetchFrmDB(ByVal StrXml As String) As String()
        Return New OM_UserPrivilages().FnFetchFrmDB(StrXml)
    End Function
    Protected Overrides Function FnDeleteFrmDB(ByVal StrXml As String) As String()
        Return New OM_UserPrivilages().FnDeleteFrmDB(StrXml)
    End Function
    Protected Overrides Function FnEnt(ByVal StrTag As String, ByVal StrUsr As String) As String()
        Return {"evUsrId", StrUsr, "evMnuId", "M_USRPRIV", "evScrId", "SCR_USRPRV", "evLogDt", "2026-12-15", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag}
    End Function

    <Fact>
    Public Sub AChangeWaitsAsPendingAndARejectKeepsTheRightsAsTheyWere()
        ' The rights row and a V operation are inserted directly. The operation insert lists no
        ' columns, so its three values follow the table's column order.
        FnSql("INSERT INTO ""SAM_tUsrPrvlg"" (""UserId"", ""MnuId"") VALUES ($1, 'M_BANK')", StrHolder("e"))
        FnSql("INSERT INTO ""SAM_tUsrMnuOprtn"" VALUES ($1, 'M_BANK', 'V')", StrHolder("e"))
        ' A change to N~New waits as P001. Its pending row is keyed by holder and menu joined with
        ' "|", and the checker's U fetch by that PKID shows the proposed value.
        Assert.Equal("P001", FnSet("MC", "MAKER", StrHolder("e"), "N~New"))
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID""::text FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrHolder("e") & "|M_BANK"))
        Assert.Contains("<OprtnNew_AssignValueAvailable>N~New</OprtnNew_AssignValueAvailable>", FnFetch("U", StrHolder("e"), StrPKID, "CHECKER")(1))
        ' Rejecting gives P004, leaves the operation at V and removes the pending row.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrHolder("e")))
        Assert.Equal("V", FnOprtns(StrHolder("e")))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrHolder("e") & "|M_BANK"))
    End Sub

    <Fact>
    Public Sub AnApprovalAppliesThePendingChangeNotTheApproversScreen()
        FnAddHolder(StrHolder("f"))
        FnSql("INSERT INTO ""SAM_tUsrPrvlg"" (""UserId"", ""MnuId"", ""Approve"") VALUES ($1, 'M_BANK', 'Y')", StrHolder("f"))
        FnSql("INSERT INTO ""SAM_tUsrMnuOprtn"" VALUES ($1, 'M_BANK', 'V')", StrHolder("f"))
        Assert.Equal("P001", FnSet("MC", "MAKER", StrHolder("f"), "N~New"))
        ' The checker's request carries D~Delete, yet after approval the operation is N. So the
        ' approval applies the maker's pending change, not the approver's screen.
        Assert.Equal("P003", FnSet("A", "CHECKER", StrHolder("f"), "D~Delete"))
        Assert.Equal("N", FnOprtns(StrHolder("f")))
    End Sub
End Class
