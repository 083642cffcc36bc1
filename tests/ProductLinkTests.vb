''' <summary>The product link screen, each call as the start makes it.</summary>
Public Class ProductLinkTests
    ''' <summary>
    ''' Each test adds its own suffix (a to d, or "none"), so tests do not share a product.
    ''' </summary>
    Private ReadOnly StrPrd As String = "P" & StrRun

    Private Function FnPlReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrPrdId As String, Optional ByVal StrHeads As String = "GL100", Optional ByVal StrPKID As String = "") As String
        ' One SAM_tPrdGlLnk grid element is made per comma-separated head, so "GL100,GL200" gives
        ' two. The GLHeadId field takes only the first head.
        Dim StrGrid As String = String.Concat(StrHeads.Split(","c).Select(Function(StrH) "<SAM_tPrdGlLnk GLHeadId=""" & StrH & """/>"))
        Return FnReq("<SAM_tPrdGlLnk><PrdId>" & StrPrdId & "</PrdId><GLHeadId>" & StrHeads.Split(","c)(0) & "</GLHeadId><HeadName/><CyId/></SAM_tPrdGlLnk><TBLCONTROL><BrId/><DataGrid_GrdXml><GRID>" & StrGrid & "</GRID></DataGrid_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_PRDLNK", "evScrId", "SCR_PL", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrPrdId As String, Optional ByVal StrHeads As String = "GL100", Optional ByVal StrPKID As String = "") As String
        Return FnMsgCodes(New WELNONO.SAM.OM.OM_ProductLink().FnSetToDB(FnPlReq(StrTag, StrUsr, StrPrdId, StrHeads, StrPKID), "false")(1))
    End Function

    Private Function FnHeads(ByVal StrPrdId As String) As String
        ' Lists head:Approve for the product, ordered by GLHeadId, for example "GL100:Y,GL200:Y".
        ' A product with no rows gives "".
        Return FnSql("SELECT coalesce(string_agg(""GLHeadId"" || ':' || ""Approve"", ',' ORDER BY ""GLHeadId""), '') FROM ""SAM_tPrdGlLnk"" WHERE ""PrdId"" = $1", StrPrdId)
    End Function

    <Fact>
    Public Sub ANewLinkIsApprovedByASecondUserAndADuplicateIsRefused()
        ' Both heads save with P006. The same product again answers V027, the maker's approval
        ' answers P008, and the checker's answers P003 and sets Y on every head.
        Assert.Equal("P006", FnSet("NC", "MAKER", StrPrd & "a", "GL100,GL200"))
        Assert.Equal("V027", FnSet("NC", "MAKER", StrPrd & "a"))
        Assert.Equal("P008", FnSet("A", "MAKER", StrPrd & "a"))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrPrd & "a"))
        Assert.Equal("GL100:Y,GL200:Y", FnHeads(StrPrd & "a"))
    End Sub

    <Fact>
    Public Sub AModificationShowsPendingAndARejectKeepsTheStoredHeads()
        FnSet("NC", "MAKER", StrPrd & "b")
        FnSet("A", "CHECKER", StrPrd & "b")
        ' The MC save with GL300 answers P001. The tag M fetch shows GL300 with evRecStatus U. A
        ' reject (P004) leaves the stored "GL100:Y".
        Assert.Equal("P001", FnSet("MC", "MAKER", StrPrd & "b", "GL300"))
        Dim StrRet() As String = New WELNONO.SAM.OM.OM_ProductLink().FnFetchFrmDB(FnPlReq("M", "MAKER", StrPrd & "b", "GL100"))
        Assert.Contains("GLHeadId=""GL300""", StrRet(1))
        Assert.Contains("<evRecStatus>U</evRecStatus>", StrRet(1))
        Assert.Equal("P004", FnSet("R", "CHECKER", StrPrd & "b"))
        Assert.Equal("GL100:Y", FnHeads(StrPrd & "b"))
    End Sub

    <Fact>
    Public Sub AnUnknownHeadIsRefusedOnSaveAndOnLookUp()
        ' The unknown head GLX answers V002 and stores no row.
        Assert.Equal("V002", FnSet("NC", "MAKER", StrPrd & "c", "GLX"))
        Assert.Equal("", FnHeads(StrPrd & "c"))
        ' The TextChanged event on TXTGLHeadId looks up the first head sent, GL200, and fills
        ' HeadName.
        Dim StrRet() As String = New WELNONO.SAM.OM.OM_ProductLink().FnCallFrmUIEvent(FnPlReq("", "MAKER", StrPrd & "c", "GL200"), "TXTGLHeadId", "TextChanged")
        Assert.Contains("<HeadName>Savings deposits</HeadName>", StrRet(1))
    End Sub

    <Fact>
    Public Sub ADraftIsConfirmedAndTheLinkDeleted()
        Assert.Equal("P005", FnSet("NF", "MAKER", StrPrd & "d"))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrPrd & "d"))
        ' The tag G fetch sends an empty product, so the PrdId in the answer comes from the draft.
        ' Tag GC with that PKID saves with P006 and removes the draft.
        Assert.Contains("<PrdId>" & StrPrd & "d</PrdId>", New WELNONO.SAM.OM.OM_ProductLink().FnFetchFrmDB(FnPlReq("G", "MAKER", "", "GL100", StrPKID))(1))
        Assert.Equal("P006", FnSet("GC", "MAKER", StrPrd & "d", "GL100", StrPKID))
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID))
        ' Deleting the confirmed link answers P002 and removes all of its heads.
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_ProductLink().FnDeleteFrmDB(FnPlReq("D", "MAKER", StrPrd & "d"))(1)))
        Assert.Equal("", FnHeads(StrPrd & "d"))
    End Sub

    <Fact>
    Public Sub AnUnknownLinkIsNotReportedDeleted()
        ' A product never saved is deleted with status "0".
        Assert.Equal("0", New WELNONO.SAM.OM.OM_ProductLink().FnDeleteFrmDB(FnPlReq("D", "MAKER", StrPrd & "none"))(0))
    End Sub
End Class
