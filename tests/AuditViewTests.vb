''' <summary>The audit view screen, as the start calls it.</summary>
Public Class AuditViewTests
    ''' <summary>
    ''' Builds a view request, tag V, as CHECKER, with the PKID in HDU_PK_ID. The key is a string,
    ''' so the test can also send a negated or an empty one.
    ''' </summary>
    Private Function FnView(ByVal StrPKID As String) As String()
        Return New SAM.OM.OM_SAMAuditView().FnFetchFrmDB(FnReq("<SAM_tAudit><IsParent>true</IsParent></SAM_tAudit><TBLCONTROLDEF><HDU_PK_ID>" & StrPKID & "</HDU_PK_ID></TBLCONTROLDEF>",
                                                                "evUsrId", "CHECKER", "evMnuId", "M_AUDIT", "evScrId", "M_AUDIT", "evLogDt", StrRun, "evOprtnTag", "V"))
    End Function

    <Fact>
    Public Sub ItShowsAPendingEntryAndRefusesAnUnknownOrEmptyOne()
        ' Inserts a pending SAM_tUnAuth row for M_AUDIT and reads back its generated PKID.
        Dim StrPKID As String = CStr(FnSql("INSERT INTO ""SAM_tUnAuth"" (""MnuId"", ""TblVal"", ""CrtdBy"") VALUES ('M_AUDIT', $1, 'MAKER') RETURNING ""PKID""", "AV" & StrRun))
        Assert.Equal("-1", FnView(StrPKID)(0))
        ' A negated PKID is expected to give V017, and an empty one V013.
        Assert.Equal("V017", FnMsgCodes(FnView("-" & StrPKID)(1)))
        Assert.Equal("V013", FnMsgCodes(FnView("")(1)))
    End Sub
End Class
