Imports WELNONO.SAM.OM
''' <summary>The UI mapping screen, each call as the start makes it.</summary>
Public Class UIMappingTests
    ''' <summary>
    ''' Screen ids carry the run suffix; a to c are seeded as screens, while d is only ever saved as
    ''' a draft.
    ''' </summary>
    Private ReadOnly StrScr As String = "U" & StrRun
    ''' <summary>
    ''' The operation grid is escaped text for Details_GrdXml and holds two operations; StrOne keeps
    ''' only OP02 and serves as the modified grid.
    ''' </summary>
    Private Const StrBoth As String = "&lt;ROOT&gt;&lt;ITEMDET OprtnId=""OP01""/&gt;&lt;ITEMDET OprtnId=""OP02""/&gt;&lt;/ROOT&gt;"
    Private Const StrOne As String = "&lt;ROOT&gt;&lt;ITEMDET OprtnId=""OP02""/&gt;&lt;/ROOT&gt;"

    ''' <summary>
    ''' This runs before every test; ON CONFLICT DO NOTHING keeps the repeated seeding of the three
    ''' SAM_tScrMst rows harmless.
    ''' </summary>
    Public Sub New()
        For Each StrId As String In {StrScr & "a", StrScr & "b", StrScr & "c"}
            FnSql("INSERT INTO ""SAM_tScrMst"" (""ScrID"", ""ScrName"") VALUES ($1, 'Test screen') ON CONFLICT DO NOTHING", StrId)
        Next
    End Sub

    ''' <summary>
    ''' The grid goes in TBLCONTROL rather than in the mapping row, and HDU_PK_ID carries the PKID
    ''' that the H and G fetches look up.
    ''' </summary>
    Private Function FnMapReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrScrId As String, Optional ByVal StrGrd As String = StrBoth, Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tBusnsOprtnUIMapng><ScrID>" & StrScrId & "</ScrID><ShowApprop>Y</ShowApprop><WOAcct>GL100</WOAcct><IsParent>false</IsParent></SAM_tBusnsOprtnUIMapng>" &
                     "<TBLCONTROL><OpBrId/><Details_GrdXml>" & StrGrd & "</Details_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><Task/></TBLOMTASK>",
                     "evUsrId", StrUsr, "evMnuId", "M_UIMAP", "evScrId", "SCR_UIMAP", "evLogDt", StrRun, "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrScrId As String, Optional ByVal StrGrd As String = StrBoth) As String
        Return FnMsgCodes(New OM_UIMapping().FnSetToDB(FnMapReq(StrTag, StrUsr, StrScrId, StrGrd), "false")(1))
    End Function

    ''' <summary>
    ''' Returns the mapped operation ids sorted and joined by "|", for example "OP01|OP02", so the
    ''' tests can compare a set as one string; it returns Nothing when no rows exist.
    ''' </summary>
    Private Function FnOprtns(ByVal StrScrId As String) As String
        Return CStr(FnSql("SELECT string_agg(""OprtnId"", '|' ORDER BY ""OprtnId"") FROM ""SAM_tBusnsOprtnUIMapngDtl"" WHERE ""ScrID"" = $1", StrScrId))
    End Function

    <Fact>
    Public Sub AMappingIsApprovedByASecondUserAndShownInItsGrid()
        ' The detail rows exist as soon as NC is saved. The maker's own approval gives P008 and a
        ' checker's gives P003, after which Approve is Y.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrScr & "a"))
        Assert.Equal("OP01|OP02", FnOprtns(StrScr & "a"))
        Assert.Equal("P008", FnSet("A", "MAKER", StrScr & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrScr & "a"))
        Assert.Equal("Y", CStr(FnSql("SELECT ""Approve"" FROM ""SAM_tBusnsOprtnUIMapng"" WHERE ""ScrID"" = $1", StrScr & "a")))
        ' The fetch escapes quotes as &quot;, so they are restored before the operation's name
        ' attribute is searched for.
        Assert.Contains("OprtnName=""Cash withdrawal""", New OM_UIMapping().FnFetchFrmDB(FnMapReq("V", "MAKER", StrScr & "a"))(1).Replace("&quot;", """"))
    End Sub

    <Fact>
    Public Sub TheChecksStopAnUnknownScreenOrOperation()
        ' An unknown screen and an unknown operation both give V031, and an empty screen id gives
        ' V013.
        Assert.Equal("V031", FnSet("NC", "MAKER", "NOSCR" & StrRun))
        Assert.Equal("V031", FnSet("NC", "MAKER", StrScr & "b", "&lt;ROOT&gt;&lt;ITEMDET OprtnId=""NOOP""/&gt;&lt;/ROOT&gt;"))
        Assert.Equal("V013", FnSet("NC", "MAKER", ""))
        ' Fetching an unknown screen with M, V or N gives V031 and still echoes the requested
        ' ScrID in the answer.
        For Each StrTag As String In {"M", "V", "N"}
            Dim StrAns As String = New OM_UIMapping().FnFetchFrmDB(FnMapReq(StrTag, "MAKER", "NOSCR" & StrRun))(1)
            Assert.Equal("V031", FnMsgCodes(StrAns))
            Assert.Contains("<ScrID>NOSCR" & StrRun & "</ScrID>", StrAns)
        Next
    End Sub

    <Fact>
    Public Sub AChangeWaitsIsRejectedThenApprovedIntoHistory()
        ' MC before any mapping exists answers "0" with E001 and creates no SAM_tUnAuth row.
        Dim StrRet() As String = New OM_UIMapping().FnSetToDB(FnMapReq("MC", "MAKER", StrScr & "c"), "false")
        Assert.Equal({"0", "E001"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrScr & "c"))
        FnSet("NC", "MAKER", StrScr & "c")
        FnSet("A", "CHECKER", StrScr & "c")
        ' Once the mapping is approved, an MC keeping only OP02 gives P001, and the M fetch then
        ' reports evRecStatus U.
        Assert.Equal("P001", FnSet("MC", "MAKER", StrScr & "c", StrOne))
        Assert.Contains("<evRecStatus>U</evRecStatus>", New OM_UIMapping().FnFetchFrmDB(FnMapReq("M", "MAKER", StrScr & "c"))(1))
        ' The first rejection gives P004, a second gives E001, and the detail still holds both
        ' operations.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrScr & "c", StrOne))
        Assert.Equal("E001", FnSet("R", "CHECKER", StrScr & "c", StrOne))
        Assert.Equal("OP01|OP02", FnOprtns(StrScr & "c"))
        ' A second modification, this time approved, leaves only OP02 in the detail, while the
        ' highest HistPKID (cast to text for CStr) still holds OP01.
        FnSet("MC", "MAKER", StrScr & "c", StrOne)
        FnSet("A", "CHECKER", StrScr & "c")
        Assert.Equal("OP02", FnOprtns(StrScr & "c"))
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"")::text FROM ""SAM_tBusnsOprtnUIMapng_H"" WHERE ""ScrID"" = $1", StrScr & "c"))
        Assert.Contains("OprtnId=""OP01""", New OM_UIMapping().FnFetchFrmDB(FnMapReq("H", "MAKER", StrScr & "c", "", StrHist))(1).Replace("&quot;", """"))
        ' Deleting an approved mapping is refused with V099.
        Assert.Equal("V099", FnMsgCodes(New OM_UIMapping().FnDeleteFrmDB(FnMapReq("D", "MAKER", StrScr & "c"))(1)))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndAnUnapprovedMappingIsDeleted()
        ' A draft saved under screen d comes back, with its ScrID, when fetched by the newest
        ' SAM_tDraft PKID.
        Assert.Equal("P005", FnSet("NF", "MAKER", StrScr & "d", StrOne))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"")::text FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrScr & "d"))
        Assert.Contains("<ScrID>" & StrScr & "d</ScrID>", New OM_UIMapping().FnFetchFrmDB(FnMapReq("G", "MAKER", StrScr & "d", "", StrPKID))(1))
        ' Screen b had no mapping saved by the refusal test. Here NC leaves it unapproved, and
        ' deleting it answers "-1" with P002 and removes the header row.
        FnSet("NC", "MAKER", StrScr & "b")
        Dim StrRet() As String = New OM_UIMapping().FnDeleteFrmDB(FnMapReq("D", "MAKER", StrScr & "b"))
        Assert.Equal({"-1", "P002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Null(FnSql("SELECT ""ScrID"" FROM ""SAM_tBusnsOprtnUIMapng"" WHERE ""ScrID"" = $1", StrScr & "b"))
    End Sub
End Class
