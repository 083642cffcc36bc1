Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
''' <summary>The framework rules the screens rest on.</summary>
Public Class FrameworkTests
    Private ReadOnly objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private ReadOnly objTDll As New TTDeveloper.StrManip
    Private ReadOnly objtxn As New DAComCon
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test names its connection with a fresh
    ''' GUID. FnOpen and the closing calls must use this same key.
    ''' </summary>
    Private ReadOnly StrKey As String = Guid.NewGuid().ToString

    ''' <summary>
    ''' Opens a connection under StrKey with the configured connection string, and optionally starts
    ''' a read-committed transaction. Each test closes the connection itself.
    ''' </summary>
    Private Sub FnOpen(Optional ByVal BlnTxn As Boolean = False)
        objtxn.FuncCreateConnection(StrKey, New CBS_Config.CBS_Config().GetCnStr)
        If BlnTxn Then objtxn.FuncBeginTransaction(StrKey, DAComCon.UdtTransactionLevel.ReadCommited)
    End Sub

    <Fact>
    Public Sub ScreenXmlRoundTripsTablesEntityVariablesAndMessages()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim StrErr As String = Nothing
        ' Reads each DETAIL child other than ENTVAR and ERRMSG as a row of a table with that name,
        ' taking both its attributes and its child elements as columns. The entity variables go
        ' into ColnEntVar and the message block into StrErr.
        objXMLMsg.FuncGetXMLString("<DETAIL><T1 A=""1""><B>x &amp; y</B><G><R k=""v""/></G></T1><T1 A=""2""/><ENTVAR><evUsrId>U1</evUsrId></ENTVAR><ERRMSG><MSG/></ERRMSG></DETAIL>", ColnEntVar, ds, StrErr)
        ' An empty MSG comes back as an empty ERRMSG block.
        Assert.Equal("<ERRMSG></ERRMSG>", StrErr)
        ' Looking up "EVUSRID" finds evUsrId, so entity names match without regard to case.
        Assert.Equal("U1", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "EVUSRID"))
        Assert.Equal(2, ds.Tables("T1").Rows.Count)
        Assert.Equal("x & y", CStr(ds.Tables("T1").Rows(0)("B")))
        ' A child element with its own markup is kept as an XML string in column G.
        Assert.Equal("<R k=""v"" />", CStr(ds.Tables("T1").Rows(0)("G")))
        Dim StrOut As String = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, objXMLMsg.FuncAppendMessage(StrErr, "P006", "PROCESS", "Saved"))
        ' On the way out, attributes become elements and missing values become empty elements,
        ' while G is escaped as text. The appended message gets CODE, TYPE, TEXT and an empty
        ' PARAM.
        Assert.Equal("<DETAIL><T1><A>1</A><B>x &amp; y</B><G>&lt;R k=""v"" /&gt;</G></T1><T1><A>2</A><B /><G /></T1><ENTVAR><evUsrId>U1</evUsrId></ENTVAR><ERRMSG><MSG><CODE>P006</CODE><TYPE>PROCESS</TYPE><TEXT>Saved</TEXT><PARAM /></MSG></ERRMSG></DETAIL>", StrOut)
        ds.Tables.Add("Empty").Columns.Add("C")
        ds.Tables("T1").Rows(1)("B") = DBNull.Value
        ' The DataSet-to-XML round trip keeps an empty table, the column order and a DBNull value.
        Dim dsBack As DataSet = objTDll.FnXMLToDS(objTDll.FnDSToXML(ds))
        Assert.Equal(0, dsBack.Tables("Empty").Rows.Count)
        Assert.Equal({"A", "B", "G"}, dsBack.Tables("T1").Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName))
        Assert.True(IsDBNull(dsBack.Tables("T1").Rows(1)("B")))
    End Sub

    <Fact>
    Public Sub EntityVariablesChangeInPlaceOrAreAdded()
        Dim ColnEntVar() As Collection = Nothing
        ' Nothing is passed for the DataSet or the error, so only the entity variables are read.
        objXMLMsg.FuncGetXMLString("<DETAIL><ENTVAR><evA>1</evA><evB>2</evB></ENTVAR></DETAIL>", ColnEntVar, Nothing, "")
        Dim objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ' "EVA" updates evA in place, keeping its written case, while evC is appended at the end.
        ' Its DBNull value is written as an empty element.
        objGen.FnChngEntColValues(ColnEntVar, "EVA", "9")
        objGen.FnChngEntColValues(ColnEntVar, "evC", DBNull.Value)
        ' A name that is not present returns an empty string.
        Assert.Equal("", objGen.FnRtnEntColValue(ColnEntVar, "evMissing"))
        Assert.Contains("<ENTVAR><evA>9</evA><evB>2</evB><evC /></ENTVAR>", objXMLMsg.FuncSetXMLString(ColnEntVar, Nothing, ""))
    End Sub

    <Fact>
    Public Sub MessagesTakeTheirParametersAndFallBackToEnglish()
        ' Reading P010 in fr-FR gives the English text, and "A|B" fills its two parameters in
        ' order.
        Assert.Equal("A generated. The new B is", TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("A|B", objTDll.FNReadResource("P010", "fr-FR", "MSG")))
        ' With an empty first parameter the "|" marker stays in the text; with "Branch" it is
        ' replaced.
        Assert.Equal("Invalid |", objXMLMsg.FnGetMsg("V002", "en-US", "", "", ""))
        Assert.Equal("Invalid Branch", objXMLMsg.FnGetMsg("V002", "en-US", "Branch", "", ""))
        ' An unknown code comes back unchanged.
        Assert.Equal("NOCODE", objTDll.FNReadResource("NOCODE", "en-US"))
        ' Without captions XML the column name is returned; with it, the caption is read from the
        ' table and column elements.
        Assert.Equal("BrId", TTXMLMessage.clsXMLMessage.FnReadCaption(Nothing, "SAM_tBrMst", "BrId"))
        Assert.Equal("Branch", TTXMLMessage.clsXMLMessage.FnReadCaption("<C><SAM_tBrMst><BrId>Branch</BrId></SAM_tBrMst></C>", "SAM_tBrMst", "BrId"))
    End Sub

    <Fact>
    Public Sub ApprovalStatusCodesFollowMakerCheckerAndLevels()
        Dim StrMnu As String = "MT" & StrRun
        ' Creates a menu with two approval levels, which the approval sequence below relies on.
        FnSql("INSERT INTO ""SAM_tMenu"" (""MnuId"", ""ApprvLvls"") VALUES ($1, 2)", StrMnu)
        FnOpen()
        Try
            Dim objuna As New TTUnAuthorized.TTUnAuthorized
            ' FnChkApprv reports "-1" for the two-level menu and "0" for M_BANK.
            Assert.Equal("-1", objuna.FnChkApprv(StrKey, StrMnu)(0))
            Assert.Equal("0", objuna.FnChkApprv(StrKey, "M_BANK")(0))
            objuna.FnInsertUnAuth(StrKey, StrMnu, "K1", "BR01", "", "MAKER", "D1", "<x/>")
            ' On the two-level menu, FnApprove returns these codes: "4" when the maker approves,
            ' "2" for the first checker, "5" when that checker approves again, and "1" for a
            ' second checker. The last approval also returns the stored XML.
            Assert.Equal("4", objuna.FnApprove(StrKey, StrMnu, "K1", "BR01", "MAKER", "D2")(0))
            Assert.Equal("2", objuna.FnApprove(StrKey, StrMnu, "K1", "BR01", "C1", "D2")(0))
            Assert.Equal("5", objuna.FnApprove(StrKey, StrMnu, "K1", "BR01", "C1", "D2")(0))
            Dim StrRet() As String = objuna.FnApprove(StrKey, StrMnu, "K1", "BR01", "C2", "D2")
            Assert.Equal("1", StrRet(0))
            Assert.Equal("<x/>", CStr(objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)(0)))
            ' After the maker updates the pending copy, a first approval returns "2" again. A
            ' reject at that point returns "-1". The second checker's approval then returns "3",
            ' and a further reject returns "0".
            objuna.FnUpdateUnAuth(StrKey, StrMnu, "K1", "BR01", "", "<y/>", "MAKER", "D3")
            Assert.Equal("2", objuna.FnApprove(StrKey, StrMnu, "K1", "BR01", "C1", "D4")(0))
            Assert.Equal("-1", objuna.FnReject(StrKey, StrMnu, "K1", "BR01")(0))
            Assert.Equal("3", objuna.FnApprove(StrKey, StrMnu, "K1", "BR01", "C2", "D4")(0))
            Assert.Equal("0", objuna.FnReject(StrKey, StrMnu, "K1", "BR01")(0))
            ' FnIsHistory gives "Y" for M_DATASRC and "N" for M_BANK.
            Assert.Equal("Y", WELNONO.FnIsHistory(StrKey, "", "M_DATASRC"))
            Assert.Equal("N", WELNONO.FnIsHistory(StrKey, "", "M_BANK"))
        Finally
            objtxn.FuncCloseConnection(StrKey)
        End Try
    End Sub

    <Fact>
    Public Sub TheNextValueIsShownUntilTakenAndAHigherProposalIsTaken()
        Dim objSeq As New TTSeqCreator.DAComCon_SeqCreator
        Dim StrPurp As String = "SQ" & StrRun
        FnOpen()
        Try
            ' Showing the next value of a new purpose gives "1" and does not take it.
            Assert.Equal("1", CStr(objTDll.FnXMLToDS(objSeq.GetNextValue(StrKey, StrPurp)).Tables(0).Rows(0)("Value")))
            ' A proposal of 5, at or above the shown value, is taken unchanged with Changed "0",
            ' and the next value becomes 6.
            Dim dr As DataRow = objTDll.FnXMLToDS(objSeq.SetNextValue(StrKey, "5", StrPurp)).Tables(0).Rows(0)
            Assert.Equal({"5", "0"}, {CStr(dr("Value")), CStr(dr("Changed"))})
            Assert.Equal("6", CStr(objTDll.FnXMLToDS(objSeq.GetNextValue(StrKey, StrPurp)).Tables(0).Rows(0)("Value")))
            ' Proposing 5 again, now below 6, returns 6 with Changed "1". The higher proposal of
            ' 10 is taken as given.
            dr = objTDll.FnXMLToDS(objSeq.SetNextValue(StrKey, "5", StrPurp)).Tables(0).Rows(0)
            Assert.Equal({"6", "1"}, {CStr(dr("Value")), CStr(dr("Changed"))})
            dr = objTDll.FnXMLToDS(objSeq.SetNextValue(StrKey, "10", StrPurp)).Tables(0).Rows(0)
            Assert.Equal({"10", "0"}, {CStr(dr("Value")), CStr(dr("Changed"))})
            ' After this initialisation, the next value for branch B2 comes out as BR100X.
            objSeq.InitializeSeqProperties(StrKey, StrPurp, 100, 5, "BR", "X", "1", "B2", "", "", "", 0)
            Assert.Equal("BR100X", CStr(objTDll.FnXMLToDS(objSeq.GetNextValue(StrKey, StrPurp, "B2")).Tables(0).Rows(0)("Value")))
        Finally
            objtxn.FuncCloseConnection(StrKey)
        End Try
    End Sub

    <Fact>
    Public Sub ARolledBackTransactionLeavesNothingAndACommittedOneStays()
        Dim objDraft As New TTDraft.DAL_Draft
        FnOpen(True)
        ' Element 1 of FnInsertDraft is the new draft PKID, which the queries at the end look up.
        Dim StrGone As String = objDraft.FnInsertDraft(StrKey, "M_BANK", "K", "", "", "<x/>", "U", "D")(1)
        objtxn.FuncRollbackTransaction(StrKey)
        ' A new transaction starts on the same open connection, so the connection outlives the
        ' rollback.
        objtxn.FuncBeginTransaction(StrKey, DAComCon.UdtTransactionLevel.Serializable)
        Dim StrKept As String = objDraft.FnInsertDraft(StrKey, "M_BANK", "K", "", "", "<x/>", "U", "D")(1)
        objtxn.FuncCommitTransaction(StrKey)
        objtxn.FuncCloseConnection(StrKey)
        ' The rolled-back draft is gone, while the committed one stays after the connection
        ' closes.
        Assert.Null(FnSql("SELECT ""PKID"" FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrGone))
        Assert.NotNull(FnSql("SELECT ""PKID"" FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrKept))
    End Sub

    <Fact>
    Public Sub ListItemsRunThePurposeQueryWithTheNamedValues()
        ' Stores a purpose whose query takes the named parameter @p_MnuID.
        FnSql("INSERT INTO ""SAM_tListItem"" VALUES ($1, 'SELECT ""MnuId"" FROM ""SAM_tMenu"" WHERE ""MnuId"" = @p_MnuID')", "LM" & StrRun)
        Dim objWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim ColnValues As New Collection From {"M_BANK"}
        Dim ColnNames As New Collection From {"p_MnuID"}
        ' Values and names are paired by position, so M_BANK is bound to p_MnuID.
        Dim ds As DataSet = objWELNONO.FnRtnListItem(StrKey, "LM" & StrRun, ColnValues, ColnNames)
        ' Single() also checks that the query returned exactly one row.
        Assert.Equal("M_BANK", CStr(ds.Tables(0).Rows.Cast(Of DataRow).Single()(0)))
        ' A purpose that does not exist gives a DataSet with no tables.
        Assert.Equal(0, objWELNONO.FnRtnListItem(StrKey, "NOPURPOSE").Tables.Count)
    End Sub
End Class
