''' <summary>The payout type screen, each call as the start makes it.</summary>
Public Class PayoutTypeEntTests
    ''' <summary>
    ''' Builds a SAM_tAcctPayOutTypeEnt request: ID, name (default "Monthly"), debit product
    ''' (default FD01) with fixed BO IDs, and credit product SB01. HDU_PK_ID is carried in
    ''' TBLCONTROLDEF.
    ''' </summary>
    Private Function FnPayReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrId As String, Optional ByVal StrName As String = "Monthly", Optional ByVal StrPKID As String = "", Optional ByVal StrDrPrd As String = "FD01") As String
        Return FnReq("<SAM_tAcctPayOutTypeEnt><PayOutTypeID>" & StrId & "</PayOutTypeID><PayOutTypeName>" & StrName & "</PayOutTypeName><DrPrdID>" & StrDrPrd & "</DrPrdID><DrBOId>OP01</DrBOId><CrPrdID>SB01</CrPrdID><CrBOId>OP02</CrBOId></SAM_tAcctPayOutTypeEnt>" &
                     "<TBLCONTROL><OprBrId/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_PAYOUT", "evScrId", "SCR_PAY", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrId As String, Optional ByVal StrName As String = "Monthly") As String()
        ' This screen takes a Boolean False as its second argument, where the other screens here
        ' are passed the string "false".
        Return New OM_PayoutTypeEnt().FnSetToDB(FnPayReq(StrTag, StrUsr, StrId, StrName), False)
    End Function

    ''' <summary>Saves a new payout type; the sequence gives its ID, which is answered.</summary>
    Private Function FnNew() As String
        Dim StrRet() As String = FnSet("NC", "MAKER", "new")
        ' Sending the ID "new" answers P010 then P006. The assigned ID is read from the answer's
        ' PayOutTypeID element; \w+ takes letters, digits and underscores only.
        Assert.Equal({"-1", "P010,P006"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Return Text.RegularExpressions.Regex.Match(StrRet(1), "<PayOutTypeID>(\w+)</PayOutTypeID>").Groups(1).Value
    End Function

    Private Function FnMain(ByVal StrCol As String, ByVal StrId As String) As String
        ' StrCol is placed inside the quoted identifier, so it must be an exact column name.
        Return CStr(FnSql("SELECT """ & StrCol & """ FROM ""SAM_tAcctPayOutTypeEnt"" WHERE ""PayOutTypeID"" = $1", StrId))
    End Function

    <Fact>
    Public Sub NewShowsTheIdTheSaveKeepsAndASecondSaveOfItGetsAnother()
        Dim objId As New Text.RegularExpressions.Regex("<PayOutTypeID>(\w+)</PayOutTypeID>")
        ' A tag N fetch proposes an ID. Saving with it keeps that ID and answers only P006. Saving
        ' with the same ID again adds P010 and a new ID, so "Monthly" and "Second" end up stored
        ' under two IDs.
        Dim StrId As String = objId.Match(New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("N", "MAKER", ""), False)(1)).Groups(1).Value
        Dim StrRet() As String = FnSet("NC", "MAKER", StrId)
        Assert.Equal({"-1", "P006", StrId}, {StrRet(0), FnMsgCodes(StrRet(1)), objId.Match(StrRet(1)).Groups(1).Value})
        StrRet = FnSet("NC", "MAKER", StrId, "Second")
        Assert.Equal({"-1", "P010,P006"}, {StrRet(0), FnMsgCodes(StrRet(1))})
        Assert.Equal({"Monthly", "Second"}, {FnMain("PayOutTypeName", StrId), FnMain("PayOutTypeName", objId.Match(StrRet(1)).Groups(1).Value)})
    End Sub

    <Fact>
    Public Sub ANewTypeAwaitsApprovalAndAnUnknownProductIsRefused()
        Dim StrId As String = FnNew()
        Assert.Equal("N", FnMain("Approve", StrId))
        ' A new type starts with Approve N. A debit product NOPRD answers status "0" with V031.
        Dim StrRet() As String = New OM_PayoutTypeEnt().FnSetToDB(FnPayReq("NC", "MAKER", "new", "Bad", "", "NOPRD"), False)
        Assert.Equal({"0", "V031"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub

    <Fact>
    Public Sub ASecondUserApprovesAChangeAndTheMakerIsRefused()
        Dim StrId As String = FnNew()
        ' The maker's own approval answers "0". The checker's approval answers "-1" and sets
        ' Approve to Y.
        Assert.Equal("0", FnSet("A", "MAKER", StrId)(0))
        Assert.Equal("-1", FnSet("A", "CHECKER", StrId)(0))
        Assert.Equal("Y", FnMain("Approve", StrId))
        Assert.Equal("P001", FnMsgCodes(FnSet("MC", "MAKER", StrId, "Yearly")(1)))
        ' After the MC save the tag M fetch shows the pending name "Yearly" with evRecStatus U.
        ' The stored name changes only after the checker approves.
        Dim StrRet() As String = New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("M", "MAKER", StrId, ""), False)
        Assert.Contains("<PayOutTypeName>Yearly</PayOutTypeName>", StrRet(1))
        Assert.Contains("<evRecStatus>U</evRecStatus>", StrRet(1))
        FnSet("A", "CHECKER", StrId)
        Assert.Equal("Yearly", FnMain("PayOutTypeName", StrId))
        ' The newest history row keeps the name from before that approval, "Monthly". The tag V
        ' fetch shows the approved main row.
        Dim StrHist As String = CStr(FnSql("SELECT max(""HistPKID"") FROM ""SAM_tAcctPayOutTypeEnt_H"" WHERE ""PayOutTypeID"" = $1", StrId))
        Assert.Contains("<PayOutTypeName>Monthly</PayOutTypeName>", New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("H", "MAKER", StrId, "", StrHist), False)(1))
        Assert.Contains("<Approve>Y</Approve>", New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("V", "MAKER", StrId, ""), False)(1))
    End Sub

    <Fact>
    Public Sub ARejectDropsTheChangeAndAFetchOfAnUnknownTypeIsRefused()
        Dim StrId As String = FnNew()
        ' A tag V fetch of an unapproved type answers P019. The first reject answers "-1" and sets
        ' Reject to Y, and a second reject answers "0".
        Assert.Equal("P019", FnMsgCodes(New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("V", "MAKER", StrId, ""), False)(1)))
        Assert.Equal("-1", FnSet("R", "CHECKER", StrId)(0))
        Assert.Equal("Y", FnMain("Reject", StrId))
        Assert.Equal("0", FnSet("R", "CHECKER", StrId)(0))
        ' A tag M fetch for an ID never saved answers V031.
        Assert.Equal("V031", FnMsgCodes(New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("M", "MAKER", "none" & StrRun), False)(1)))
    End Sub

    <Fact>
    Public Sub AHistoryFetchWithNoHistoryIsRefused()
        Dim objPay As New OM_PayoutTypeEnt()
        ' A tag N fetch answers "-1". A tag H fetch with HDU_PK_ID "0" for the ID "none" answers
        ' "0".
        Assert.Equal("-1", objPay.FnFetchFrmDB(FnPayReq("N", "MAKER", ""), False)(0))
        Assert.Equal("0", objPay.FnFetchFrmDB(FnPayReq("H", "MAKER", "none", "", "0"), False)(0))
    End Sub

    <Fact>
    Public Sub ADraftComesBackAndDeleteRemovesTheType()
        ' The draft's TblVal is the ID that was sent, "D" plus StrRun, so its newest PKID brings
        ' the "Draft" name back under tag G.
        Assert.Equal("P005", FnMsgCodes(FnSet("NF", "MAKER", "D" & StrRun, "Draft")(1)))
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", "D" & StrRun))
        Assert.Contains("<PayOutTypeName>Draft</PayOutTypeName>", New OM_PayoutTypeEnt().FnFetchFrmDB(FnPayReq("G", "MAKER", "", "", StrPKID), False)(1))
        Dim StrId As String = FnNew()
        ' Delete answers P002 and removes the row, so a second delete of the same ID answers "0".
        Assert.Equal("P002", FnMsgCodes(New OM_PayoutTypeEnt().FnDeleteFrmDB(FnPayReq("D", "MAKER", StrId), False)(1)))
        Assert.Null(FnSql("SELECT 1 FROM ""SAM_tAcctPayOutTypeEnt"" WHERE ""PayOutTypeID"" = $1", StrId))
        Assert.Equal("0", CStr(New OM_PayoutTypeEnt().FnDeleteFrmDB(FnPayReq("D", "MAKER", StrId), False)(0)))
        ' The PAYOUTPRD list includes the product FD01 that every request here uses as its debit
        ' product.
        Assert.Contains("<PrdID>FD01</PrdID>", New OM_PayoutTypeEnt().FnRtnListItem("PAYOUTPRD", FnPayReq("", "MAKER", "")))
    End Sub
End Class
