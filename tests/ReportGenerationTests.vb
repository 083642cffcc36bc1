''' <summary>The report definition screen, each call as the start makes it.</summary>
Public Class ReportGenerationTests
    ''' <summary>
    ''' Builds a FRW_tSchldRpts request: routine code, RptCode (default R1), name and frequency D.
    ''' The parameter grid holds one row, BrId = BR01 on SAM_tBrMst.
    ''' </summary>
    Private Function FnRgReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRoutine As String, Optional ByVal StrName As String = "Daily balances", Optional ByVal StrPKID As String = "", Optional ByVal StrRpt As String = "R1") As String
        Return FnReq("<FRW_tSchldRpts><RoutineRptCode>" & StrRoutine & "</RoutineRptCode><RptCode>" & StrRpt & "</RptCode><RptName>" & StrName & "</RptName><Frequency>D</Frequency></FRW_tSchldRpts><FRW_tSchldRptsParams><ParamName/><ParamVal/><ParamTblName/></FRW_tSchldRptsParams>" &
                     "<TBLCONTROL><OprBrID/><RPTGRD_GrdXml><NewDataSet><ITEMDET ParamName=""BrId"" ParamVal=""BR01"" ParamTblName=""SAM_tBrMst"" GrdRecStatus=""""/></NewDataSet></RPTGRD_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_RPTGEN", "evScrId", "SCR_RG", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrRoutine As String, Optional ByVal StrName As String = "Daily balances", Optional ByVal StrPKID As String = "") As String
        Return FnMsgCodes(New WELNONO.SAM.OM.OM_ReportGeneration_Add().FnSetToDB(FnRgReq(StrTag, StrUsr, StrRoutine, StrName, StrPKID), "false")(1))
    End Function

    ''' <summary>
    ''' Fetches always run as MAKER with an empty name. RptCode can be overridden so a fetch can be
    ''' sent without one.
    ''' </summary>
    Private Function FnFetch(ByVal StrTag As String, ByVal StrRoutine As String, Optional ByVal StrPKID As String = "", Optional ByVal StrRpt As String = "R1") As String()
        Return New WELNONO.SAM.OM.OM_ReportGeneration_Add().FnFetchFrmDB(FnRgReq(StrTag, "MAKER", StrRoutine, "", StrPKID, StrRpt), "false")
    End Function

    Private Function FnRpt(ByVal StrRoutine As String) As String
        ' Reads name, colon, Approve and Reject as one string, and max over the rows gives one
        ' value. An approved report reads "Daily balances:YN"; no rows read "".
        Return FnSql("SELECT coalesce(max(""RptName"" || ':' || ""Approve"" || ""Reject""), '') FROM ""FRW_tSchldRpts"" WHERE ""RoutineRptCode"" = $1", StrRoutine)
    End Function

    <Fact>
    Public Sub ANewReportNeedsItsCodesAndASecondUsersApproval()
        Dim StrRt As String = "GA" & StrRun
        ' A tag N fetch with an empty RptCode answers V013.
        Assert.Equal("V013", FnMsgCodes(FnFetch("N", StrRt, "", "")(1)))
        Assert.Equal("P006", FnSet("NC", "MAKER", StrRt))
        ' The same routine saved twice answers V027. Approval by the maker answers P008 and by the
        ' checker P003.
        Assert.Equal("V027", FnSet("NC", "MAKER", StrRt))
        Assert.Equal("P008", FnSet("A", "MAKER", StrRt))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrRt))
        Assert.Equal("Daily balances:YN", FnRpt(StrRt))
        ' A tag V fetch returns the parameter grid as attributes. The TextChanged event on
        ' TXTRptCode returns the parameter name as a ParamName element.
        Assert.Contains("ParamVal=""BR01""", FnFetch("V", StrRt)(1))
        Assert.Contains("<ParamName>BrId</ParamName>", New WELNONO.SAM.OM.OM_ReportGeneration_Add().FnCallFrmUIEvent(FnRgReq("", "MAKER", StrRt), "TXTRptCode", "TextChanged", "false")(1))
    End Sub

    <Fact>
    Public Sub AModificationIsApprovedIntoTheHistoryAndANewReportRejected()
        Dim StrRt As String = "GB" & StrRun
        FnSet("NC", "MAKER", StrRt)
        FnSet("A", "CHECKER", StrRt)
        ' The MC save answers P001 and tag M shows "Changed". The stored name changes only after
        ' approval ("Changed:YN").
        Assert.Equal("P001", FnSet("MC", "MAKER", StrRt, "Changed"))
        Assert.Contains("<RptName>Changed</RptName>", FnFetch("M", StrRt)(1))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrRt))
        Assert.Equal("Changed:YN", FnRpt(StrRt))
        ' The tag H fetch is sent with an empty HDU_PK_ID and still returns the name from before
        ' the modification.
        Assert.Contains("<RptName>Daily balances</RptName>", FnFetch("H", StrRt)(1))
        FnSet("NC", "MAKER", StrRt & "r")
        ' The rejected new report keeps its row with Reject Y ("Daily balances:NY"), and a tag V
        ' fetch of it answers P019.
        Assert.Equal("P004", FnSet("R", "CHECKER", StrRt & "r"))
        Assert.Equal("Daily balances:NY", FnRpt(StrRt & "r"))
        Assert.Equal("P019", FnMsgCodes(FnFetch("V", StrRt & "r")(1)))
    End Sub

    <Fact>
    Public Sub ADraftIsConfirmedAndTheReportDeleted()
        Dim StrRt As String = "GD" & StrRun
        Assert.Equal("P005", FnSet("NF", "MAKER", StrRt))
        ' The draft key joins routine and report codes with "|", for example "GD" + StrRun +
        ' "|R1".
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrRt & "|R1"))
        Assert.Contains("<RoutineRptCode>" & StrRt & "</RoutineRptCode>", FnFetch("G", "", StrPKID)(1))
        Assert.Equal("P006", FnSet("GC", "MAKER", StrRt, "Daily balances", StrPKID))
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_ReportGeneration_Add().FnDeleteFrmDB(FnRgReq("D", "MAKER", StrRt), "false")(1)))
        Assert.Equal("", FnRpt(StrRt))
    End Sub

    <Fact>
    Public Sub ANewReportWaitsOnceAndAnUnknownOneIsNotDeleted()
        Dim StrRt As String = "GP" & StrRun
        Assert.Equal("P006", FnSet("NC", "MAKER", StrRt))
        ' One new save leaves exactly one SAM_tUnAuth row under that routine|R1 key. FnSql answers
        ' a Long here.
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrRt & "|R1")))
        Assert.Equal("0", New WELNONO.SAM.OM.OM_ReportGeneration_Add().FnDeleteFrmDB(FnRgReq("D", "MAKER", "GNO" & StrRun), "false")(0))
    End Sub
End Class
