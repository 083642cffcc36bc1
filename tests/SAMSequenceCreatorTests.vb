''' <summary>The sequence creator, each call as the start makes it.</summary>
Public Class SAMSequenceCreatorTests
    ''' <summary>
    ''' Each request carries one grid row for branch BR01: prefix StrPrefix, suffix "/A", start
    ''' value 1000 and step 5.
    ''' </summary>
    Private Function FnSqReq(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrPurpose As String, Optional ByVal StrPrefix As String = "AC", Optional ByVal StrPKID As String = "") As String
        Return FnReq("<SAM_tSeqInitial><Purpose>" & StrPurpose & "</Purpose></SAM_tSeqInitial><FRW_tBRuleLnk><GLHeadId/></FRW_tBRuleLnk><TBLCONTROL><OprBrID/><GRDItems_GrdXml><GRID><S BrId=""BR01"" Prefix=""" & StrPrefix & """ Suffix=""/A"" StartVal=""1000"" IncrBy=""5""/></GRID></GRDItems_GrdXml></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                     "evUsrId", StrUsr, "evMnuId", "M_SEQ", "evScrId", "SCR_SQ", "evLogDt", "2026-12-14", "evBrId", "BR01", "evDateTime", StrRun, "evUsrBrwLang", "en-US", "evOprtnTag", StrTag)
    End Function

    ''' <summary>
    ''' Returns only the message code of the reply.
    ''' </summary>
    Private Function FnSet(ByVal StrTag As String, ByVal StrUsr As String, ByVal StrPurpose As String, Optional ByVal StrPrefix As String = "AC", Optional ByVal StrPKID As String = "") As String
        Return FnMsgCodes(New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnSetToDB(FnSqReq(StrTag, StrUsr, StrPurpose, StrPrefix, StrPKID), "false")(1))
    End Function

    ''' <summary>
    ''' Always sends an empty prefix, so any Prefix found in the reply comes from stored data.
    ''' </summary>
    Private Function FnFetch(ByVal StrTag As String, ByVal StrPurpose As String, Optional ByVal StrPKID As String = "") As String()
        Return New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnFetchFrmDB(FnSqReq(StrTag, "MAKER", StrPurpose, "", StrPKID), "false")
    End Function

    ''' <summary>
    ''' Joins one "Prefix CurrVal:ApproveReject" entry per row, such as "SB995:YN". coalesce turns
    ''' no rows into "".
    ''' </summary>
    Private Function FnSeq(ByVal StrPurpose As String) As String
        Return FnSql("SELECT coalesce(string_agg(""Prefix"" || ""CurrVal"" || ':' || ""Approve"" || ""Reject"", ','), '') FROM ""SAM_tSeqInitial"" WHERE ""Purpose"" = $1", StrPurpose)
    End Function

    <Fact>
    Public Sub AnApprovedSequenceIsTheOneTheFrameworkHandsOut()
        Dim StrPur As String = "SA" & StrRun
        Assert.Equal("P006", FnSet("NC", "MAKER", StrPur))
        ' N on a purpose that now exists answers V027. The maker's approval answers P008, and
        ' CHECKER's answers P003.
        Assert.Equal("V027", FnMsgCodes(FnFetch("N", StrPur)(1)))
        Assert.Equal("P008", FnSet("A", "MAKER", StrPur))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrPur))
        Assert.Contains("Prefix=""AC""", FnFetch("V", StrPur)(1))
        ' GetNextValue runs on a connection opened with the purpose as its name. The Finally
        ' closes that connection even when the assertion fails.
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        objtxn.FuncCreateConnection(StrPur, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
        Try
            ' The first value handed out is prefix, StartVal and suffix put together: "AC" & 1000
            ' & "/A".
            Assert.Contains("<Value>AC1000/A</Value>", New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator().GetNextValue(StrPur, StrPur, "BR01"))
        Finally
            objtxn.FuncCloseConnection(StrPur)
        End Try
    End Sub

    <Fact>
    Public Sub AnApprovedChangeKeepsTheCurrentValueAndARejectedNewOneStaysUnapproved()
        Dim StrPur As String = "SB" & StrRun
        ' M on a purpose with no record answers V017.
        Assert.Equal("V017", FnMsgCodes(FnFetch("M", StrPur)(1)))
        FnSet("NC", "MAKER", StrPur)
        FnSet("A", "CHECKER", StrPur)
        Assert.Equal("P001", FnSet("MC", "MAKER", StrPur, "SB"))
        ' Before approval, M returns the pending prefix SB.
        Assert.Contains("Prefix=""SB""", FnFetch("M", StrPur)(1))
        Assert.Equal("P003", FnSet("A", "CHECKER", StrPur))
        ' CurrVal stays at 995, which is StartVal 1000 less IncrBy 5, through the approved change.
        ' That change brings prefix SB with Approve "Y" and Reject "N", while history still shows
        ' the old prefix AC.
        Assert.Equal("SB995:YN", FnSeq(StrPur))
        Assert.Contains("Prefix=""AC""", FnFetch("H", StrPur)(1))
        FnSet("NC", "MAKER", StrPur & "r")
        Assert.Equal("P004", FnSet("R", "CHECKER", StrPur & "r"))
        ' Rejecting again answers "0" with E001. The rejected row remains as AC995 with Approve
        ' "N" and Reject "Y".
        Dim StrRej() As String = New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnSetToDB(FnSqReq("R", "CHECKER", StrPur & "r"), "false")
        Assert.Equal({"0", "E001"}, {StrRej(0), FnMsgCodes(StrRej(1))})
        Assert.Equal("AC995:NY", FnSeq(StrPur & "r"))
    End Sub

    <Fact>
    Public Sub ADraftIsConfirmedAndTheSequencesDeleted()
        Dim StrPur As String = "SD" & StrRun
        Assert.Equal("P005", FnSet("NF", "MAKER", StrPur))
        ' Drafts here are keyed by the purpose alone.
        Dim StrPKID As String = CStr(FnSql("SELECT max(""PKID"") FROM ""SAM_tDraft"" WHERE ""TblVal"" = $1", StrPur))
        Assert.Contains("<Purpose>" & StrPur & "</Purpose>", FnFetch("G", "", StrPKID)(1))
        ' GC with the draft's PKID saves the draft as a new record (P006).
        Assert.Equal("P006", FnSet("GC", "MAKER", StrPur, "AC", StrPKID))
        Assert.Equal("P002", FnMsgCodes(New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnDeleteFrmDB(FnSqReq("D", "MAKER", StrPur), "false")(1)))
        ' A second delete finds nothing and answers "0" with E001, and FnSeq shows no rows left.
        Dim StrDel() As String = New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnDeleteFrmDB(FnSqReq("D", "MAKER", StrPur), "false")
        Assert.Equal({"0", "E001"}, {StrDel(0), FnMsgCodes(StrDel(1))})
        Assert.Equal("", FnSeq(StrPur))
    End Sub

    <Fact>
    Public Sub ANewSequenceWaitsOnceAndAnEmptyPurposeIsNotSaved()
        Dim StrPur As String = "SP" & StrRun
        Assert.Equal("P006", FnSet("NC", "MAKER", StrPur))
        ' A new sequence adds exactly one pending entry. An empty purpose answers "0" with V013.
        Assert.Equal(1L, CLng(FnSql("SELECT count(*) FROM ""SAM_tUnAuth"" WHERE ""TblVal"" = $1", StrPur)))
        Dim StrRet() As String = New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnSetToDB(FnSqReq("NC", "MAKER", ""), "false")
        Assert.Equal("0", StrRet(0))
        Assert.Equal("V013", FnMsgCodes(StrRet(1)))
    End Sub

    <Fact>
    Public Sub AChangedHeadIdBringsItsNameAndAnUnknownOneIsRefused()
        Dim StrReq As String = FnSqReq("", "MAKER", "SH" & StrRun)
        ' The TextChanged handler of TXTGLHeadId is called with an empty tag, and empty HeadName
        ' and CyId elements are added for it to fill. A known head id answers "-1" with its name;
        ' an unknown one answers "0" with V002.
        Dim StrRet() As String = New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnCallFrmUIEvent(StrReq.Replace("<GLHeadId/>", "<GLHeadId>GL200</GLHeadId><HeadName/><CyId/>"), "TXTGLHeadId", "TextChanged", "false")
        Assert.Equal("-1", StrRet(0))
        Assert.Contains("<HeadName>Savings deposits</HeadName>", StrRet(1))
        StrRet = New WELNONO.SAM.OM.OM_SAMSequenceCreator().FnCallFrmUIEvent(StrReq.Replace("<GLHeadId/>", "<GLHeadId>GLX</GLHeadId><HeadName/><CyId/>"), "TXTGLHeadId", "TextChanged", "false")
        Assert.Equal({"0", "V002"}, {StrRet(0), FnMsgCodes(StrRet(1))})
    End Sub
End Class
