' Serves a screen that maintains UI mapping records for screens: each request's XML becomes a
' DataSet plus an entity collection, the operation tag picks the work, and the answer is a string
' array whose element 0 is a status and element 1 the response XML from FuncSetXMLString.
' FnSetToDB saves, drafts, rejects and approves inside a transaction, FnFetchFrmDB reads the
' record, its pending or draft copy or its history, and FnDeleteFrmDB removes pending entries and
' then the mapping in one transaction. Saves that need approval also queue the screen XML in an
' unauthorized store, and an approve later applies that stored copy. Connections are keyed by a
' string joined from menu id, user id and a date value, so the same key has to reach every create,
' begin, commit, rollback and close call. A status of "-1" is the one that leads to commit and to
' the success messages.
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_WELNONO
Namespace SAM.OM
''' <summary>
''' The fields below carry one request's parsed data, ids and results between the steps of a method,
''' and the helpers are created once per instance, so values left by one call stay in place until
''' the next call overwrites them. Every method that parses input passes _ScrXmlSchema to
''' FuncGetXMLString, so the schema name in ScrXmlSchema is read on each such call.
''' </summary>
Public Class OM_UIMapping
#Region "Variable Declaration"
    ''' <summary>
    ''' Source of the connection string; GetCnStr is read each time a connection is opened.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business layer. In FnSetToDB and FnFetchFrmDB, a "0" from FnChkValidDet or FnKeyvaldtn stops
    ''' the method, and element 1 of its result becomes the error message.
    ''' </summary>
    Dim objBL As New clsBL_UIMapping
    ''' <summary>
    ''' Data layer for the mapping table: select, insert, update, delete, history and record status.
    ''' Its ScrXmlSchema is copied from this class before the writes.
    ''' </summary>
    Dim objDAL As New clsDAL_UIMapping
    Dim ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' Converts between DataSets and XML strings (FnDSToXML, FnXMLToDS, FnXMLInAttrFrmt) and reads
    ''' message text by code and language.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Parses request XML into ColnEntVar and a DataSet, rebuilds response XML from them, and
    ''' appends coded messages to strerrmsg.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim passval As String
    ''' <summary>
    ''' Entity collection holding request variables such as evMnuId, evUsrId, evLogDt, evBrId and
    ''' evOprtnTag. Values written into it with FnChngEntColValues appear in the response XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Screen DataSet parsed from the request. FnSetToDB and FnFetchFrmDB edit it and serialize it
    ''' back as the response.
    ''' </summary>
    Dim ds As DataSet
    Dim dsreturn As DataSet
    ''' <summary>
    ''' Operation tag from evOprtnTag that picks the FnSetToDB branch.
    ''' </summary>
    Dim mode As String
    Dim Dsparam As New DataSet
    Dim Returnval As String
    Dim strFetch As String
    ''' <summary>
    ''' Message XML built up per request by FuncAppendMessage and embedded in the response by
    ''' FuncSetXMLString.
    ''' </summary>
    Dim strerrmsg As String
    Private _ScrXmlSchema As String
    Dim strMsgID As String
    Dim dsdraft As New DataSet
    Dim strconn As String
    ''' <summary>
    ''' Declared with upper bound 2, so three elements exist, but only element 0 (status) and
    ''' element 1 (XML or message) are read; the same holds for StrLclRet and StrVldRet.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim strScreen As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    ''' <summary>
    ''' Key for the connection and transaction in objtxn, also passed to every layer call, built as
    ''' screen + user + log date.
    ''' </summary>
    Dim struniqueid As String
    ''' <summary>
    ''' ScrID of the record being handled. Together with the screen and branch, it keys the pending
    ''' and draft entries.
    ''' </summary>
    Dim strScrMnVal As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Connection and transaction manager keyed by struniqueid. FnSetToDB and FnFetchFrmDB use this
    ''' shared instance, while FnDeleteFrmDB makes its own.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim strtxnflag As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF: the key for drafts, for history and for fetching a pending
    ''' entry by id.
    ''' </summary>
    Dim strPKID As String
    Dim ds1 As New DataSet
    Dim StrVldRet(2) As String
    Dim dssupd As New DataSet
    ''' <summary>
    ''' Draft store: written on NF/GF, deleted after a GC save, read on event G.
    ''' </summary>
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Store of changes waiting for a checker: approval check, fetch, insert, update, approve,
    ''' reject and delete.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim dsby As New DataSet
    Dim dsnew As New DataSet
    Dim dss As New DataSet
    Dim strscreenxml As String
    Dim strlang As String
    Private _ScrXmlCaption As String
    Dim blntxnflag As Boolean = False
    ''' <summary>
    ''' Set to "0" when FnChkApprv allows a direct save in NC/GC; it selects P020 over P006 for the
    ''' success message.
    ''' </summary>
    Dim strapprove As String
    Dim strBrId As String
#End Region

#Region "Page_Events"
    ''' <summary>
    ''' Prepares the first response for the screen. It parses the request into a new DataSet named
    ''' DETAIL, writes the user's branch from evBrId into OpBrId on row 0 of tblControl, and returns
    ''' "-1" with the rebuilt XML. The request has to carry a tblControl table with at least one
    ''' row; otherwise the row access throws and the Catch rethrows it.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()
        Try
            ' Local DataSet that hides the field of the same name, so the field is left as it was.
            Dim dsreturn As New DataSet
            Dim strReturn(2) As String
            dsreturn.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsreturn, strerrmsg, _ScrXmlSchema)
            ' The branch is kept in the strBrId field as well, while the DataSet stays local.
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsreturn.Tables("tblControl").Rows(0)("OpBrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strReturn(0) = "-1"
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsreturn, strerrmsg)
            Return strReturn

        Catch
            Throw
        End Try
    End Function
#End Region

#Region "SetToDB"
    ''' <summary>
    ''' Runs the write selected by evOprtnTag: NC and GC save a new or changed mapping, MC saves a
    ''' modification, NF and GF store a draft, R rejects and A approves a pending change. Every
    ''' branch opens a connection and a ReadCommitted transaction under struniqueid, commits when
    ''' its status is "-1" and rolls back otherwise, and the Finally block closes the connection on
    ''' every exit. allowoverride is passed unchanged to the insert and update calls. A tag outside
    ''' this list leaves through Exit Function and returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' Example: menu id "MNU7", user "USR2" and log date value "LD" give struniqueid
            ' "MNU7USR2LD". The same user saving on the same screen under the same log date gets
            ' the same key.
            struniqueid = strScreen + strCrtdBy + strCrtdDt
            ' ScrID is read from row 0 of the first table, so that table needs a row.
            strScrMnVal = ds.Tables(0).Rows(0)("ScrID")
            ' The draft key; a GC save deletes the draft stored under it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' XML of the screen as received, before any column is added. It serves as the select
            ' parameter that decides between insert and update.
            passval = objTDll.FnDSToXML(ds)
            ' The G variant also deletes the draft stored under strPKID once the save has
            ' succeeded.
            If mode = "NC" Or mode = "GC" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                blntxnflag = True
                objDAL.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                objBL.ScrXmlCaption = ScrXmlCaption
                objBL.ScrXmlSchema = ScrXmlSchema
                ' The screen is validated on the XML rebuilt from ds and the entity collection. A
                ' "0" result returns at once with the validator's message; nothing has been
                ' written yet, and the Finally block closes the connection.
                StrVldRet = objBL.FnChkValidDet(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrVldRet(0) = "0" Then
                    strerrmsg = StrVldRet(1)
                    StrVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrVldRet
                End If
                ' FnChkApprv returning "0" takes the direct path: the mapping is written to the
                ' main table and P020 is shown. Any other value also queues the screen XML in the
                ' unauthorized store for a checker once the mapping is saved, and P006 is shown.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then
                    strapprove = "0"
                    ' dsby is a copy, so LstApprvdDt and LstApprvdBy are added to the copy and ds
                    ' keeps its columns.
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                    Dim strAuth = "M"
                    Dim strurec = "N"
                    ' Whether the mapping exists is judged by selecting with passval. When the
                    ' parsed result has a table, the mapping is updated with action "M"; otherwise
                    ' it is inserted. Both calls take the raw request XML and strurec "N".
                    strFetch = CStr(objDAL.FuncSAM_sSelUIMapping(struniqueid, passval))
                    dsreturn = objTDll.FnXMLToDS(strFetch)
                    If dsreturn.Tables.Count > 0 Then

                        If dsreturn.Tables.Count > 0 Then
                            StrLclRet = objDAL.FuncSAM_sUPDUIMapping(strXml, allowoverride, strAuth, strurec)
                        End If
                    Else
                        StrLclRet = objDAL.FuncSAM_sINSUIMapping(strXml, strurec, allowoverride)
                    End If
                Else
                    Dim dsReturn1 As DataSet
                    ' Snapshot of the screen taken before the write; it is what gets queued for
                    ' the checker.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    Dim strAuth = "M"
                    Dim strurec = "N"
                    strFetch = CStr(objDAL.FuncSAM_sSelUIMapping(struniqueid, passval))
                    dsreturn = objTDll.FnXMLToDS(strFetch)
                    If dsreturn.Tables.Count > 0 Then

                        If dsreturn.Tables.Count > 0 Then
                            StrLclRet = objDAL.FuncSAM_sUPDUIMapping(strXml, allowoverride, strAuth, strurec)
                        End If
                    Else
                        StrLclRet = objDAL.FuncSAM_sINSUIMapping(strXml, strurec, allowoverride)
                    End If
                    strScrChangXML = objTDll.FnDSToXML(ds)
                    dsReturn1 = New DataSet
                    Dim StrRetVal() As String
                    ' Looked up after the write, so the queue step knows whether to update or
                    ' insert its entry.
                    StrRetVal = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                    ' StrRetVal(0) is "0" when no pending record exists, which leads to an insert;
                    ' an existing entry is overwritten. A failed save queues nothing.
                    If StrLclRet(0) <> "-1" Then
                    ElseIf StrRetVal(0) <> "0" Then
                        ' Element 1 holds the existing entry as XML. A parsed result with a table
                        ' means the entry is overwritten with the new snapshot; no table means a
                        ' new entry is inserted.
                        dsReturn1 = objTDll.FnXMLToDS(StrRetVal(1))

                        If dsReturn1.Tables.Count > 0 Then
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strscreenxml)

                        End If
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                    End If
                End If

                ' In GC mode a successful save is followed by the draft delete inside the same
                ' transaction, and its result replaces StrLclRet, so a failed delete also rolls back
                ' the save.
                If mode = "GC" And StrLclRet(0) = "-1" Then
                    StrLclRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If
                ' By this point, success of the save, of the queue step and, in GC, of the draft
                ' delete has all arrived as "-1" in StrLclRet(0).
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    blntxnflag = False
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    blntxnflag = False
                End If
                ' Closed before the message is built; the Finally block calls close again on the
                ' same key.
                objtxn.FuncCloseConnection(struniqueid)
                If StrLclRet(0) = "-1" Then
                    ' strapprove is set only on the direct path, so "0" here means the mapping
                    ' went straight to the main table.
                    If strapprove = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    End If
                Else
                    ' Any failure appends E001 to strerrmsg and returns it with the failing call's
                    ' status.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            ElseIf mode = "MC" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = True
                objDAL.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                objBL.ScrXmlCaption = ScrXmlCaption
                objBL.ScrXmlSchema = ScrXmlSchema
                StrVldRet = objBL.FnChkValidDet(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrVldRet(0) = "0" Then
                    strerrmsg = StrVldRet(1)
                    StrVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrVldRet
                End If
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                    Dim strAuth = "M"
                    Dim strurec = "N"
                    strFetch = CStr(objDAL.FuncSAM_sSelUIMapping(struniqueid, passval))
                    dsreturn = objTDll.FnXMLToDS(strFetch)
                    If dsreturn.Tables.Count > 0 Then

                        If dsreturn.Tables.Count > 0 Then
                            StrLclRet = objDAL.FuncSAM_sUPDUIMapping(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strAuth, strurec)
                        End If
                    Else
                        ' dsby is read only here, so only an inserted record gets the
                        ' auto-approval columns.
                        StrLclRet = objDAL.FuncSAM_sINSUIMapping(objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), strurec, allowoverride)
                    End If
                Else
                    Dim dsReturn1 As DataSet
                    Dim StrRetVal() As String
                    strscreenxml = objTDll.FnDSToXML(ds)
                    strScrChangXML = objTDll.FnDSToXML(ds)
                    dsReturn1 = New DataSet
                    Dim strAuth = "M"
                    Dim strurec = "N"
                    ' With approval required, the mapping is updated with action "M" before the
                    ' queue entry is written, and the entry only when the update succeeds.
                    StrLclRet = objDAL.FuncSAM_sUPDUIMapping(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strAuth, strurec)
                    ' Same pending lookup as in NC. A non-"0" result whose XML parses to a table
                    ' updates the entry; otherwise a new entry is inserted.
                    StrRetVal = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                    If StrLclRet(0) <> "-1" Then
                    ElseIf StrRetVal(0) <> "0" Then
                        dsReturn1 = objTDll.FnXMLToDS(StrRetVal(1))

                        If dsReturn1.Tables.Count > 0 Then
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strscreenxml, strCrtdBy, strCrtdDt)

                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                        End If
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                    End If
                End If
                If mode = "GC" Then
                    StrLclRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    strtxnflag = False
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    strtxnflag = False
                End If
                objtxn.FuncCloseConnection(struniqueid)
                ' P001 is the success message here, whether or not the change went through
                ' approval.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", strlang, "MSG"))
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet
            ElseIf mode = "NF" Or mode = "GF" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = True
                strtxnflag = "Y"
                strscreenxml = passval
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    strtxnflag = False
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    strtxnflag = False
                End If
                Return StrLclRet
            ElseIf mode = "R" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = True
                objDAL.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strBrId)
                Dim straction As String = "R"
                Dim MainTabDBField As Integer = 0
                Dim strURec As String = "N"
                ' The reject clears the pending entry, then, when there was one, updates the
                ' mapping with action "R"; the update's result decides the commit.
                If StrLclRet(0) = "-1" Then StrLclRet = objDAL.FuncSAM_sUPDUIMapping(strXml, allowoverride, straction, strURec)
                ' P004 on success, E001 otherwise.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    strtxnflag = False
                    ' After the commit the status is changed to "0", so a successful reject
                    ' reaches the caller as "0" with the P004 message. A failure keeps the failing
                    ' call's status.
                    StrLclRet(0) = "0"
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    strtxnflag = False
                End If
                Return StrLclRet
            ElseIf mode = "A" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = True
                strtxnflag = "Y"
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strBrId, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    ' Row 0 of dssupd holds the queued screen XML in column 0 and further values
                    ' in the columns after it.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                    ' Row 0, column 0 holds the queued screen XML, and ds is replaced by it so the
                    ' update applies and the response shows the approved values.
                    ds1 = objTDll.FnXMLToDS(CStr(dssupd.Tables(0).Rows(0)(0)))
                    ds = ds1.Copy
                    Dim i As Integer
                    ' Each column from index 1 on is added to table 0 of ds with its row 0 value;
                    ' for a row with columns 0 to 3, the loop runs for 1, 2 and 3 and adds three
                    ' columns. A name already in that table makes Columns.Add throw, which the
                    ' Catch turns into a rollback.
                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, CStr(dssupd.Tables(0).Rows(0)(i)))
                    Next
                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    Dim straction As String = "A"
                    Dim MainTabDBField As Integer = 1
                    Dim strURec As String = "Y"
                    ' The approved copy is written with action "A" and strurec "Y", while saves
                    ' use "N".
                    StrLclRet = objDAL.FuncSAM_sUPDUIMapping(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, straction, strURec)
                    ' The update's status, not this delete's, decides the commit.
                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E014"
                    End If
                Else
                    If StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "P008"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P009"
                    End If
                End If
                ' The message text is read with the fixed language "en-US".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"))
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    strtxnflag = False
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    strtxnflag = False
                End If
                ' The response is built from ds, which after a "1" status is the approved copy.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            Else
                Exit Function
            End If
        Catch

            ' Any exception rolls back under struniqueid and is rethrown; the Finally block still
            ' closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
#End Region

#Region "Fetching data from DB"

    ''' <summary>
    ''' Reads data for the screen according to evOprtnTag: M loads a record for editing, V for
    ''' viewing, H its history, N loads much as M does, U fetches a pending entry by id and G a
    ''' draft. It opens a connection under struniqueid but begins no transaction, and the Finally
    ''' block closes it. M, V and N first run key validation and return its message when it yields
    ''' "0". M and N take the pending copy over the main table when one exists, so the screen shows
    ''' the latest values still awaiting approval.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            struniqueid = strScreen + strCrtdBy + strCrtdDt
            strScrMnVal = ds.Tables(0).Rows(0)("ScrID")
            ' An empty ScrID in the request is filled from evScrId and written back, so every
            ' later select and serialized response carries it.
            If strScrMnVal = "" Then
                strScrMnVal = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ds.Tables(0).Rows(0)("ScrID") = strScrMnVal
            End If
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strEvent = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strconn = objBbkConfig.GetCnStr
            ' All reads below share this connection; no transaction is begun here.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            blntxnflag = True
            If strEvent = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Key validation runs on the rebuilt XML. "0" returns its message and "-1"
                ' continues. Any other status matches neither arm, and the method reaches its end
                ' returning Nothing.
                StrLclRet = objBL.FnKeyvaldtn(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrRet(1) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    Dim dstempunauth As New DataSet
                    ' Pending entry for this screen, ScrID and branch. "6" gives message P010 and
                    ' returns with status "6". Another non-"0" status carries the entry. "0" means
                    ' there is none, so the main table is read.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf StrLclRet(0) <> "0" Then
                        dsreturn = objTDll.FnXMLToDS(StrLclRet(1))
                        dstempunauth = objTDll.FnXMLToDS(CStr(dsreturn.Tables(0).Rows(0)(0)))
                        ' Only ScrId, ShowApprop, WOAcct and the grid XML are taken from the
                        ' pending copy; every other value in ds stays as the request sent it.
                        ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrId") = dstempunauth.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrId")
                        ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ShowApprop") = dstempunauth.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ShowApprop")
                        ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("WOAcct") = dstempunauth.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("WOAcct")
                        ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") = dstempunauth.Tables("TBLCONTROL").Rows(0)("Details_GrdXml")
                        ' After FnReturnRecStatusEnt, when FnFetchRecStatus returns "1", its first
                        ' row's SendToEdit, LstModBy and LstModDt go into evRecModifiedStatus,
                        ' evModifiedBy and evModifiedDate, which the response then serializes.
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strEvent, strBrId, "N", "N")
                        Dim dsSendtoEdit As New DataSet
                        StrRet = objDAL.FnFetchRecStatus(struniqueid, CStr(ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")))
                        If StrRet(0) = "1" Then
                            dsSendtoEdit = objTDll.FnXMLToDS(StrRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsSendtoEdit.Tables(0).Rows(0)("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsSendtoEdit.Tables(0).Rows(0)("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsSendtoEdit.Tables(0).Rows(0)("LstModDt")))
                        End If
                        ' The status stays what FnFetchFrmUnAuth returned, since only element 1 is
                        ' replaced.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        objDAL.FuncSAM_sSelUIMapping(struniqueid, objTDll.FnDSToXML(ds))
                        strFetch = CStr(objDAL.FuncSAM_sSelUIMapping(struniqueid, objTDll.FnDSToXML(ds)))
                        dsreturn = objTDll.FnXMLToDS(strFetch)
                        If dsreturn.Tables.Count > 0 Then
                            ' The main-table rows go into the grid column as attribute-format XML.
                            ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") = objTDll.FnXMLInAttrFrmt(dsreturn)
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strEvent, strBrId, "N", "N")
                            Dim dsSendtoEditmod As New DataSet
                            StrRet = objDAL.FnFetchRecStatus(struniqueid, CStr(ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")))
                            If StrRet(0) = "1" Then
                                dsSendtoEditmod = objTDll.FnXMLToDS(StrRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsSendtoEditmod.Tables(0).Rows(0)("SendToEdit")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsSendtoEditmod.Tables(0).Rows(0)("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsSendtoEditmod.Tables(0).Rows(0)("LstModDt")))
                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                            objtxn.FuncCloseConnection(struniqueid)
                            Return StrLclRet
                        Else
                            ' No table in the select result gives status "0" with message V017.
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"))
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                    Return StrLclRet
                End If
            ElseIf strEvent = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnKeyvaldtn(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrRet(1) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    Dim dsReturn As New DataSet
                    Dim dsSend As New DataSet
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    strFetch = CStr(objDAL.FuncSAM_sSelUIMapping(struniqueid, objTDll.FnDSToXML(ds)))
                    dsReturn = New DataSet
                    dsReturn = objTDll.FnXMLToDS(strFetch)
                    If dsReturn.Tables.Count > 0 Then
                        Dim dsResult As New DataSet
                        dsResult.DataSetName = "DETAIL"
                        Dim dtOrg_Main As New DataTable
                        Dim dtOrg_Det As New DataTable
                        Dim dtOrg_Master As New DataTable
                        Dim dtOrg_Controldef As DataTable
                        ' Tables are copied because a DataTable that belongs to one DataSet can't
                        ' be added to another; copying leaves ds intact. All four named tables
                        ' have to be in the request, since a missing name yields Nothing and Copy
                        ' then throws.
                        dtOrg_Main = ds.Tables("SAM_tBusnsOprtnUIMapng").Copy
                        dtOrg_Det = ds.Tables("TBLCONTROL").Copy
                        dtOrg_Master = ds.Tables("TBLCONTROLDEF").Copy
                        dtOrg_Controldef = ds.Tables("TBLOMTASK").Copy
                        dsResult.Tables.Add(dtOrg_Main)
                        dsResult.Tables.Add(dtOrg_Det)
                        dsResult.Tables.Add(dtOrg_Master)
                        dsResult.Tables.Add(dtOrg_Controldef)
                        Dim dtGrid As New DataTable
                        ' The selected rows become the grid, renamed ITEMDET before they are
                        ' turned into attribute-format XML.
                        dtGrid = dsReturn.Tables("SAM_tBusnsOprtnUIMapng").Copy
                        dsSend.Tables.Add(dtGrid)
                        dsSend.Tables(0).TableName = "ITEMDET"
                        dsResult.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") = objTDll.FnXMLInAttrFrmt(dsSend)
                        dsResult.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID") = ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")
                        dsResult.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ShowApprop") = ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ShowApprop")
                        dsResult.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("WOAcct") = ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("WOAcct")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strEvent, strBrId, "N", "N")
                        Dim dsSendtoEdtver As New DataSet
                        StrRet = objDAL.FnFetchRecStatus(struniqueid, CStr(ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")))
                        If StrRet(0) = "1" Then
                            dsSendtoEdtver = objTDll.FnXMLToDS(StrRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsSendtoEdtver.Tables(0).Rows(0)("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsSendtoEdtver.Tables(0).Rows(0)("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsSendtoEdtver.Tables(0).Rows(0)("LstModDt")))
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsResult, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' Nothing found gives status "0" with P019.
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                End If
            ElseIf strEvent = "H" Then
                Dim dtrec As New DataTable
                Dim dsreturn1 As New DataSet
                Dim myCtrenTasksid As New Collection
                myCtrenTasksid.Add(strPKID)
                dsreturn1 = objDAL.FuncSAM_sSelUIMapping_H(struniqueid, strPKID)
                If dsreturn1.Tables.Count > 0 Then
                    ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") = objTDll.FnXMLInAttrFrmt(dsreturn1)
                End If
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strEvent, strBrId, "N", "N")
                Dim dsSendtoEditversion As New DataSet
                StrRet = objDAL.FnFetchRecStatus(struniqueid, CStr(ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")))
                If StrRet(0) = "1" Then
                    dsSendtoEditversion = objTDll.FnXMLToDS(StrRet(1))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsSendtoEditversion.Tables(0).Rows(0)("SendToEdit")))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsSendtoEditversion.Tables(0).Rows(0)("LstModBy")))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsSendtoEditversion.Tables(0).Rows(0)("LstModDt")))
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                StrLclRet(0) = "-1"
                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet
            ElseIf strEvent = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnKeyvaldtn(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrRet(1) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    Dim dstempnext As New DataSet
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf StrLclRet(0) <> "0" Then
                        dsreturn = objTDll.FnXMLToDS(StrLclRet(1))
                        dstempnext = objTDll.FnXMLToDS(CStr(dsreturn.Tables(0).Rows(0)(0)))
                        ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrId") = dstempnext.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrId")
                        ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ShowApprop") = dstempnext.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ShowApprop")
                        ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("WOAcct") = dstempnext.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("WOAcct")
                        ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") = dstempnext.Tables("TBLCONTROL").Rows(0)("Details_GrdXml")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        objDAL.FuncSAM_sSelUIMapping(struniqueid, objTDll.FnDSToXML(ds))
                        strFetch = CStr(objDAL.FuncSAM_sSelUIMapping(struniqueid, objTDll.FnDSToXML(ds)))
                        dsreturn = objTDll.FnXMLToDS(strFetch)
                        If dsreturn.Tables.Count > 0 Then
                            ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") = objTDll.FnXMLInAttrFrmt(dsreturn)
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecStatus", "-1")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                            objtxn.FuncCloseConnection(struniqueid)
                            Return StrLclRet
                        Else
                            ds.DataSetName = "DETAIL"
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecStatus", "-1")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        End If
                    End If
                    Return StrLclRet
                End If
            ElseIf strEvent = "W" Then
            ElseIf strEvent = "U" Then
                ' The pending entry is fetched by HDU_PK_ID. Its row 0, column 0 holds the queued
                ' screen XML, which becomes the response instead of ds. The status is whatever
                ' FnGETUnAuth returned.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dsnew = objTDll.FnXMLToDS(CStr(dss.Tables(0).Rows(0)(0)))
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strEvent, strBrId, "N", "N")
                Dim dsSendtoEditnext As New DataSet
                StrRet = objDAL.FnFetchRecStatus(struniqueid, CStr(ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")))
                If StrRet(0) = "1" Then
                    dsSendtoEditnext = objTDll.FnXMLToDS(StrRet(1))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsSendtoEditnext.Tables(0).Rows(0)("SendToEdit")))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsSendtoEditnext.Tables(0).Rows(0)("LstModBy")))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsSendtoEditnext.Tables(0).Rows(0)("LstModDt")))
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet
            ElseIf strEvent = "G" Then
                ' The draft is read by HDU_PK_ID; row 0, column 0 of its first table holds the
                ' stored screen XML.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                ' When the draft table has no rows, no branch returns and the method ends
                ' returning Nothing.
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(CStr(dsdraft.Tables(0).Rows(0)(0)))
                    ' The key is written back into the loaded draft, so a later GC save sent from
                    ' it deletes this draft.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                End If
            End If
        Catch

            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

#Region " Delete Function"
    ''' <summary>
    ''' Deletes a mapping and its pending entries in one transaction. It declares its own
    ''' ColnEntVar, transaction object, branch and unique id, which hide the fields, and it builds
    ''' the key from evDateTime instead of evLogDt. Validation decides the route: "1" deletes
    ''' directly, and any other result first needs FnUIMappingSEChk to return "-1", else V099 is
    ''' returned. Pending entries go before the mapping, and the status of the last step reached
    ''' decides the commit.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim ColnEntVar() As Collection
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim conType, screenEventtag, strmnuid, strusrid, strlogdt, strBrId, strDateTime, struniqueid, straction, straction1, strScrId As String
        Dim structUnAuthClsV02 As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim DAL_WELNONOobj As New DAL_WELNONO.clsWELNONO
        Dim dstoDelete As New DataSet
        structUnAuthClsV02 = New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        Try
            Dim strReturn(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            screenEventtag = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            conType = objBbkConfig.GetCnStr
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strusrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strlogdt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: menu "MNU7", user "USR2" and date-time "DT9" give "MNU7USR2DT9". The
            ' commit, rollback and close calls below use this local key.
            struniqueid = strmnuid + strusrid + strDateTime
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' straction1 holds the ScrID from the main table and is passed to the check and delete
            ' calls.
            straction1 = ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID")

            objtxn.FuncCreateConnection(struniqueid, conType)
            objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            'Check Validation
            objDAL.ScrXmlSchema = ScrXmlSchema
            ' Validation status "1" leads straight to the deletes; any other value goes through
            ' FnUIMappingSEChk.
            strReturn = objBL.FnChkValidDet(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)


            'Delete Process Start

            If strReturn(0) = "1" Then
                ' Pending entries are removed first. A non-"-1" result skips the mapping delete
                ' and adds no message of its own.
                strReturn = objuna.FnDelUnAuthRecs(struniqueid, strScrId, straction1, strlang)
                If strReturn(0) = "-1" Then
                    strReturn = objDAL.FnDelUIMapping(struniqueid, strScrId, strXml, screenEventtag, straction1, strlang)
                    If strReturn(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                        strReturn(1) = strerrmsg
                    Else
                        ' On a failed mapping delete, the data layer's element 1 becomes the
                        ' message and the status is set to "0", so the transaction rolls back.
                        strerrmsg = strReturn(1)
                        strReturn(0) = "0"
                    End If
                End If
            Else
                ' Only the status element is taken from the check. "-1" allows the deletes;
                ' anything else answers V099 and rolls back.
                strReturn(0) = objDAL.FnUIMappingSEChk(struniqueid, straction1)
                If strReturn(0) = "-1" Then
                    strReturn = objuna.FnDelUnAuthRecs(struniqueid, strScrId, straction1, strlang)
                    If strReturn(0) = "-1" Then
                        strReturn = objDAL.FnDelUIMapping(struniqueid, strScrId, strXml, screenEventtag, straction1, strlang)
                        If strReturn(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                            strReturn(1) = strerrmsg
                        Else
                            strReturn(0) = "0"
                            ' The message restarts as an empty ERRMSG element, dropping anything
                            ' appended before, and then V099 is added.
                            strerrmsg = "<ERRMSG></ERRMSG>"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V099", "Validation", objTDll.FNReadResource("V099", strlang, "MSG"))
                            strReturn(1) = strerrmsg
                        End If
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V099", "Validation", objTDll.FNReadResource("V099", strlang, "MSG"))
                    strReturn(1) = strerrmsg

                End If
            End If

            ' Commit only on "-1"; every other status rolls back both deletes.
            If strReturn(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
            End If

            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            ' The response is also kept in the StrRet field.
            StrRet(1) = strReturn(1)
            Return strReturn
        Catch
            ' Rolls back the transaction under the local key before rethrowing; the Finally block
            ' closes it.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function
#End Region

#Region " Others"

    Public Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function
#End Region

#Region "Javascript call from UI"
    ''' <summary>
    ''' Handles a UI event. It sets evTASKNAME in the entity collection to "TopLevel D" when
    ''' IsParent on row 0 of the first table is True, and to "TopLevelEn" otherwise, then returns
    ''' "-1" with the rebuilt XML. With no declared return type, it returns Object, here the
    ''' StrLclRet field array.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0)("IsParent") = True Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function


#End Region

#Region "Properties"
    'xml Schema file name and Screen caption.
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a string column named ItmName to table 0 of DSet and sets it on row 0 only. For
    ''' ("LstApprvdBy", "AUTO"), the first row gets "AUTO" and any other rows hold DBNull in the new
    ''' column. The column must not exist yet, since Columns.Add throws on a duplicate name, and
    ''' table 0 needs a row. A Nothing ItmVal makes ToString throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    'xml Schema file name and Screen caption.
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

#End Region

End Class
End Namespace
