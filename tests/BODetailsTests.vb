''' <summary>The business-operation details screen, each call as the start makes it.</summary>
Public Class BODetailsTests
    ''' <summary>
    ''' Branch id is made distinct per run from StrRun. Each test adds its own suffix (a, b, c or
    ''' z), so no test touches another's profile.
    ''' </summary>
    Private ReadOnly StrBr As String = "BB" & StrRun
    ''' <summary>
    ''' Escaped grid XML with one row: product SB, MaxAmt 50000. It is the default grid of both
    ''' helpers below.
    ''' </summary>
    Private Const StrRows As String = "&lt;ITEMDET&gt;&lt;Row PrdId=""SB"" MaxAmt=""50000""/&gt;&lt;/ITEMDET&gt;"

    ''' <summary>
    ''' Puts the branch and operation OP81 in the profile, the grid in TBLCONTROL, and a draft or
    ''' pending PKID in HDU_PK_ID.
    ''' </summary>
    Private Function FnBoReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrSfx As String, Optional ByVal StrGrid As String = StrRows, Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tBusnsOprtnBrchProfile><OprtngBrId>" & StrBr & StrSfx & "</OprtngBrId><OprtnId>OP81</OprtnId></SAM_tBusnsOprtnBrchProfile><TBLCONTROL><BoBrchProfileDetls_GrdXml>" & StrGrid & "</BoBrchProfileDetls_GrdXml></TBLCONTROL>" &
                     "<TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_BODET", "evScrId", "M_BODET", "evLogDt", "2026-12-14", "evBrId", "BR81", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Saves through FnSetToDB with the string "false" as its second argument and returns only the
    ''' message codes of the answer.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrSfx As String, Optional ByVal StrGrid As String = StrRows, Optional ByVal StrPKID As String = "") As String
        Return FnMsgCodes(New OM_AppAdmin_UL_BODetails_Add().FnSetToDB(FnBoReq(StrTag, StrUsr, StrSfx, StrGrid, StrPKID), "false")(1))
    End Function

    <Fact>
    Public Sub ANewProfileIsCheckedForDuplicatesAndApprovedByAnotherUser()
        ' A repeated NC and a new-entry fetch of the same branch and operation both give V027.
        ' Self-approval gives P010 and CHECKER's approval gives P003, after which a view shows the
        ' MaxAmt 50000 row.
        Assert.Equal("P006", FnSet("NC", "MAKER", "a"))
        Assert.Equal("V027", FnSet("NC", "MAKER", "a"))
        Assert.Equal("V027", FnMsgCodes(New OM_AppAdmin_UL_BODetails_Add().FnFetchFrmDB(FnBoReq("N", "MAKER", "a"), "false")(1)))
        Assert.Equal("P010", FnSet("A", "MAKER", "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", "a"))
        Assert.Equal("Y", CStr(FnSql("SELECT ""Approve"" FROM ""SAM_tBusnsOprtnBrchProfile"" WHERE ""OprtngBrId"" = $1", StrBr & "a")))
        Assert.Contains("MaxAmt=""50000""", New OM_AppAdmin_UL_BODetails_Add().FnFetchFrmDB(FnBoReq("V", "CHECKER", "a"), "false")(1))
    End Sub

    <Fact>
    Public Sub AModificationWaitsAndARejectionKeepsTheRows()
        FnSet("NC", "MAKER", "b")
        FnSet("A", "CHECKER", "b")
        Assert.Equal("P001", FnSet("MC", "MAKER", "b", "&lt;ITEMDET&gt;&lt;Row PrdId=""SB"" MaxAmt=""9""/&gt;&lt;/ITEMDET&gt;"))
        ' The pending change is found in SAM_tUnAuth by TblVal, which is the branch and operation
        ' joined by a bar. It is fetched with tag U and shows MaxAmt 9.
        Dim StrPKID As String = CStr(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrBr & "b|OP81"))
        Assert.Contains("MaxAmt=""9""", New OM_AppAdmin_UL_BODetails_Add().FnFetchFrmDB(FnBoReq("U", "CHECKER", "b", "", StrPKID), "false")(1))
        ' Rejection gives P004, removes the SAM_tUnAuth row and leaves the stored detail at 50000,
        ' not 9.
        Assert.Equal("P004", FnSet("R", "CHECKER", "b"))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrBr & "b|OP81"))
        Assert.Equal("50000", CStr(FnSql("SELECT ""MaxAmt"" FROM ""SAM_tBusnsOprtnBrchProfileDtl"" WHERE ""OprtngBrId"" = $1", StrBr & "b")))
    End Sub

    <Fact>
    Public Sub AConfirmedDraftIsSavedAndDeleted()
        ' NF saves a draft keyed by branch|OP81. G fetches it by PKID, and GC with that PKID
        ' creates the entry, giving P006.
        Assert.Equal("P005", FnSet("NF", "MAKER", "c"))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrBr & "c|OP81"))
        Assert.Contains("MaxAmt=""50000""", New OM_AppAdmin_UL_BODetails_Add().FnFetchFrmDB(FnBoReq("G", "MAKER", "c", "", StrPKID), "false")(1))
        Assert.Equal("P006", FnSet("GC", "MAKER", "c", StrRows, StrPKID))
        ' Delete is called without a second argument, and it is expected to give P002 and remove
        ' the profile row.
        Assert.Equal("P002", FnMsgCodes(New OM_AppAdmin_UL_BODetails_Add().FnDeleteFrmDB(FnBoReq("D", "MAKER", "c"))(1)))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tBusnsOprtnBrchProfile"" WHERE ""OprtngBrId"" = $1", StrBr & "c"))
    End Sub

    <Fact>
    Public Sub ADeleteOfAMissingProfileIsNotToldDone()
        ' Suffix z is never created, so the delete must return 0 with no message codes.
        Dim StrRet() As String = New OM_AppAdmin_UL_BODetails_Add().FnDeleteFrmDB(FnBoReq("D", "MAKER", "z"))
        Assert.Equal({"0", ""}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub TheOperationListTakesTheMenuAndBranch()
        ' The BOOPRTN list, asked with menu M_BODET and branch BR81, is expected to contain OP81.
        Assert.Contains("<OprtnId>OP81</OprtnId>", New OM_AppAdmin_UL_BODetails_Add().FnRtnListItem("BOOPRTN", FnBoReq("", "MAKER", "")))
    End Sub
End Class
