' Serves a user time-restriction screen by parsing the screen's XML into DataSets, branching on an
' operation tag, and answering with a two-element string array. Element 0 is "-1" on success and
' "0" on failure, and element 1 is the screen XML rebuilt with any messages. FnSetToDB writes the
' data. It inserts or updates the restriction record, queues changes for authorization, saves
' drafts, and rejects or approves queued entries, each inside one transaction on a connection
' keyed by menu id, user id and date-time. FnFetchFrmDB reads the record, a pending queued copy, a
' draft or history rows back into the screen. Both methods keep parsed values in class fields, so
' calls on one instance overwrite each other's state.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports CSM = WELNONO.WELNONOGEN
Imports CBS = WELNONOFRW
Imports FRWX = WELNONOFRW.FRW
Imports CSM1 = WELNONO.DAL_WELNONO

Namespace SAM.OM
''' <summary>
''' Holds the state of one request in fields; each public method parses its XML again and overwrites
''' them.
''' </summary>
Public Class OMUTRestriction
    Dim objBbkConfig As New CBS.FRW.CBS_Config.CBS_Config
    Dim objBL As New SAM.BL.clsBLUTRestriction
    Dim objDAL As New SAM.DAL.clsDALUTRestriction
    Dim ObjWELNONO As New CSM1.clsWELNONO
    Dim objTDll As New CBS.FRW.TTDeveloper.StrManip
    Dim objtll As New CBS.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New CSM.clsWELNONOGEN
    Dim objXMLMsg As New CBS.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Receives the environment values (keys starting with "ev") parsed from the request, and is
    ''' written back into every reply XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim dssnew As New DataSet, dshdr As New DataSet
    Dim objSys As New CBS.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' ds holds the parsed screen data. Its tables are addressed both by position (Tables(0),
    ''' Tables(1)) and by name, so the table order given by ScrXmlSchema matters.
    ''' </summary>
    Dim dsby As New DataSet, dss As New DataSet, dsnew As New DataSet, ds As DataSet, dsreturn As DataSet
    Dim dsret As DataSet, objdraft As New CBS.FRW.TTDraft.DAL_Draft, dsdraft As DataSet
    Dim dssA As DataSet, objxml As New CBS.FRW.TTXMLMessage.clsXMLMessage
    Dim dsDesc As New DataSet, Dsparam As New DataSet, dssupd As New DataSet, ds1 As New DataSet
    Private passval, mode, Returnval, strFetch, str, strerrmsg As String
    Private _ScrXmlSchema, XMLSchema, strconn As String
    Private objttdev As New CBS.FRW.TTDeveloper.StrManip
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objuna As New CBS.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' struniqueid names the connection and transaction held inside objtxn; every data call
    ''' receives it so that it runs on that connection.
    ''' </summary>
    Dim StrRet(2), strScreen, StrLclRet(2), strCrtdBy, strCrtdDt, struniqueid, StrOprBrID As String, DsSel As New DataSet
    Dim strDispFields, strScrMnVal, StrLRet(2), strmode, strlang, strscreenxml As String, _ScrXmlCaption As String, strmnuid, strtxnflag, strScrChangXML As String, strapprove, strPKID, strMsgID, Ret(2) As String
    Private strCrtdDtTm As String
    ''' <summary>
    ''' EFlag records that a step of FnSetToDB reported "0"; it is cleared only at the start of
    ''' FnSetToDB.
    ''' </summary>
    Dim EFlag, tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Prepares the initial screen: copies the operating branch into the hidden control field and
    ''' answers "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsHDU As New DataSet
            Dim StrInit(2) As String
            dsHDU.DataSetName = "DETAIL"
            ' The first parse uses the screen schema to fill ColnEntVar and dsHDU; the second
            ' fills dshdr, whose first table supplies evBrId.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsHDU, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, dsHDU, strerrmsg)
            ' Needs a TBLCONTROL table with at least one row and an evBrId column in dshdr;
            ' otherwise the indexer throws and the Catch rethrows it.
            dsHDU.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = dshdr.Tables(0).Rows(0)("evBrId")
            StrInit(0) = "-1"
            ' The reply is rebuilt from ColnEntVar and dsHDU, so the branch id set above goes out
            ' with it.
            StrInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHDU, strerrmsg)
            Return StrInit
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes according to evOprtnTag: NC and GC insert the record, MC updates it, NF and GF insert
    ''' or update a draft, R rejects and A approves a queued entry. Validation failures return
    ''' before any transaction begins. Each writing path opens a ReadCommitted transaction and
    ''' commits or rolls it back before returning, and Finally closes the connection. allowoverride
    ''' is passed unchanged to the data layer. A mode outside these values reaches the end and
    ''' returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            ' Cleared on every call because the field survives between calls on the same instance.
            EFlag = False
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")

            ' HDU_PK_ID addresses the draft that GC deletes and GF rewrites.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' DUsrId is the display value stored with each queue and draft entry.
            strDispFields = ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Spaces are removed after joining the three values; for example, menu "M 1", user
            ' "U2" and time "T 3" give "M1U2T3". FnFetchFrmDB builds its key from the same three
            ' values in the same way.
            struniqueid = strmnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' The branch from the environment overwrites whatever the screen sent in the hidden
            ' field.
            ds.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = StrOprBrID

            ' UsrId from the first table keys every record check, queue entry and select that
            ' follows.
            strScrMnVal = ds.Tables(0).Rows(0)("UsrId")

            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr()
            ' The connection is opened before the mode branch, so early validation returns still
            ' pass through Finally, which closes it.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Two checks run before anything is written: the user id must pass
                ' FnChkUsrIdExists, then the time ranges must pass FnChkTimeExist. A "0" from
                ' either returns the checker's message in the reply with status "0".
                StrLclRet = objBL.FnChkUsrIdExists(strScrMnVal, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                StrLclRet = objBL.FnChkTimeExist(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                objDAL.ScrXmlSchema = _ScrXmlSchema
                strFetch = objBL.FuncSelectDetails(struniqueid, strScrMnVal)
                dsreturn = objTDll.FnXMLToDS(strFetch, "")

                strtxnflag = "Y"
                ' The approval check runs on the connection before the transaction is opened. A
                ' "0" takes the direct insert path; any other answer inserts the record and also
                ' queues the change for authorization.
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy()
                    FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                    ' The direct path passes the caller's request XML unchanged to the insert.
                    StrLclRet = objDAL.FuncSAM_sINSUTRest(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    strerrmsg = StrLclRet(1)
                Else
                    ' The insert and the queue entries share one transaction, so a failed queue
                    ' insert also removes the inserted record.
                    StrLclRet = objDAL.FuncSAM_sINSUTRest(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    strerrmsg = StrLclRet(1)


                    ' The queued copy is the screen data serialized as XML; FnFetchFrmDB later
                    ' reads it back from the first cell of the queue row.
                    strScrChangXML = objTDll.FnDSToXML(ds)
                    ' When a parent menu is set and FnFetchFrmUnAuth on the parent answers "0",
                    ' the entry is queued under the parent with ParentXML. If that insert answers
                    ' "-1", a second entry under this screen's own menu follows. Otherwise, or
                    ' with no parent set, only the own-menu entry is inserted.
                    If ParentMnuId <> "" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, StrOprBrID)
                        If StrLclRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, ParentXML)
                            If StrLclRet(0) = "0" Then EFlag = True

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strScrChangXML)
                                If StrLclRet(0) = "0" Then EFlag = True
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strScrChangXML)
                            If StrLclRet(0) = "0" Then EFlag = True
                        End If

                    Else

                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strScrChangXML)
                        If StrLclRet(0) = "0" Then EFlag = True
                    End If

                End If
                ' GC also removes the draft addressed by HDU_PK_ID, inside the same transaction as
                ' the insert.
                If mode = "GC" Then

                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If StrRet(0) = "0" Then
                        EFlag = True
                        strerrmsg = objXMLMsg.FuncAppendMessage(StrRet(1), "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If

                End If
                ' Any step that reported "0" has set EFlag. The record, the queue entries and the
                ' draft deletion are then undone together, and "0" is answered.
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                    StrLclRet(0) = "0"
                Else

                    objtxn.FuncCommitTransaction(struniqueid)
                    ' No P message is appended on success, so the reply carries the message text
                    ' that the insert returned.
                    StrLclRet(0) = "-1"
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf mode = "MC" Then
                ' MC skips the user-id check and validates only the time ranges before writing.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkTimeExist(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                strtxnflag = "Y"
                ' As with insert, the approval check runs before the transaction begins; an answer
                ' of "0" updates the record directly.
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy()
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objDAL.FuncSAM_sUPDUTRest(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Looks for an entry already queued for this user under this menu and branch.
                    ' A "0" updates the record and queues a new entry, using the same parent
                    ' routing as insert. Any other answer rewrites the queued entry through
                    ' FnUpdateUnAuth and leaves the record untouched.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objDAL.FuncSAM_sUPDUTRest(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        If ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, ParentXML)
                                If StrLclRet(0) = "0" Then EFlag = True

                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then EFlag = True
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then EFlag = True
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then EFlag = True
                        End If

                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then EFlag = True
                    End If
                End If
                ' A step that reported "0" has set EFlag, and fails the answer even when a later
                ' step succeeded: P001 for "-1", otherwise E001.
                If EFlag = True Then StrLclRet(0) = "0"
                ' For example, an update answering "-1" followed by a queue insert answering "0"
                ' sets EFlag. The status then becomes "0", E001 is appended and the transaction
                ' rolls back.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)

                Else

                    objtxn.FuncCommitTransaction(struniqueid)

                End If


                Return StrLclRet

            ElseIf mode = "NF" Then
                ' NF stores the serialized screen through FnInsertDraft with the menu, user id and
                ' branch; nothing in the restriction tables is written.
                strscreenxml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)

                ' Draft calls answer "-1" on success: P005 is appended and the transaction
                ' commits. Any other answer appends E001 and rolls back.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "GF" Then
                ' GF rewrites the existing draft addressed by HDU_PK_ID with the current screen
                ' XML.
                strscreenxml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, StrOprBrID, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "R" Then

                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Reject removes the pending entry and then updates the restriction row in one
                ' transaction. A "0" from either call fails the answer and rolls both back.
                StrRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                If StrRet(0) = "0" Then EFlag = True
                StrLclRet = objDAL.FuncSAM_sUPDUTRest(struniqueid, strXml, allowoverride)
                ' When the reject answers anything but "-1", its status replaces the update's. For
                ' example, reject "0" with update "-1" yields "0", E001 and a rollback.
                If StrRet(0) <> "-1" Then
                    StrLclRet(0) = StrRet(0)
                End If
                If StrLclRet(0) = "0" Then EFlag = True
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet

            ElseIf mode = "A" Then

                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' FnApprove answers "1" with queued data to apply. An answer of "2" applies
                ' nothing and is reported as success with P014. Answers "3", "4" and "5" map to
                ' P007, V040 and P008. Any answer other than "1" or "2" sets EFlag, so the
                ' transaction rolls back.
                StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "1" Then

                    ' The answer is a table whose first cell holds the queued screen XML and whose
                    ' other columns carry extra values. The screen XML becomes ds, and each other
                    ' column is added to its first table by FnAssignToDS, so those names must not
                    ' already exist there.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ds = ds1.Copy

                    ' Starting at index 1 skips the XML cell; with three columns, the columns at
                    ' indexes 1 and 2 are added.
                    For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i))
                    Next
                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    ' The update is given the rebuilt approved data, not the approver's request
                    ' XML.
                    StrLclRet = objDAL.FuncSAM_sUPDUTRest(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)

                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' The queue entry is deleted in the same transaction, so a failed delete also
                    ' undoes the update and turns the status to "0".
                    StrRet = objuna.FnDeleteUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then
                        EFlag = True
                        StrLclRet(0) = "0"
                    End If

                    If StrLclRet(0) = "-1" Then

                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                Else
                    If StrLclRet(0) = "2" Then
                        strMsgID = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"

                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If

                End If
                ' Message text here is read with the fixed culture "en-US" rather than the user's
                ' language.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                ' Built from ds, which after an applied approval holds the queued screen data
                ' instead of the request.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If
        Catch
            ' Any exception undoes the open transaction before it is rethrown; Finally then closes
            ' the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function

    ''' <summary>
    ''' Reads data into the screen according to evOprtnTag. M loads the record or its pending queued
    ''' copy, N validates a user id, G loads a draft, U loads a queued entry by key, H loads history
    ''' by key and V loads the record for viewing. It opens a connection with the same key as
    ''' FnSetToDB but starts no transaction, and Finally closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ColnEntVar1 As Collection
        Dim modestr As String, dr, dr1 As DataTable
        Try
            ColnEntVar1 = New Collection
            dr = New DataTable
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            modestr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId")
            struniqueid = strmnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = StrOprBrID
            strScrMnVal = ds.Tables(0).Rows(0)("UsrId")
            strconn = objBbkConfig.GetCnStr()
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            objuna.FuncInitComp()
            If modestr = "M" Then
                Dim dsnew As New DataSet
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' A validation answer of "0" returns at once with its message; "-1" continues to
                ' the fetch.
                StrLclRet = objBL.FnChkValidUSRBLM(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If


                If StrLclRet(0) = "-1" Then

                    ' A queued entry for the user comes before the live record. An answer of "6"
                    ' appends only P010, any answer other than "0" loads the queued copy, and "0"
                    ' reads the live rows.
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else

                        If StrLRet(0) <> "0" Then

                            ' The queue row's first cell holds the saved screen XML, so it is
                            ' parsed a second time. Only UsrId, AllowHolidayAccess and the grid
                            ' XML are copied into the request data.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                            dsnew = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")
                            ds.Tables(0).Rows(0)("UsrId") = dsnew.Tables(0).Rows(0)("UsrId")
                            ds.Tables(0).Rows(0)("AllowHolidayAccess") = dsnew.Tables(0).Rows(0)("AllowHolidayAccess")
                            ds.Tables(1).Rows(0)("Address_GrdXml") = dsnew.Tables(1).Rows(0)("Address_GrdXml")
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, modestr, StrOprBrID, "N", "N")
                            Dim dsRecMod As New DataSet
                            ' When FnFetchRecStatus answers "-1", its SendToEdit, LstModBy and
                            ' LstModDt values are copied into evRecModifiedStatus, evModifiedBy
                            ' and evModifiedDate.
                            StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("UsrId"))
                            If StrLclRet(0) = "-1" Then
                                dsRecMod = objTDll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecMod.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecMod.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecMod.Tables(0).Rows(0)("LstModDt"))
                            End If
                            ' Looks up the user's name by user id and shows it in DUsrId, adding
                            ' that column when the screen table lacks it; the same block appears
                            ' in the other branches.
                            Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                            If Ret(0) = "-1" Then

                                dsDesc = objTDll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "SAM_tUsr_h"
                                dsDesc.Tables("SAM_tUsr_h").Columns.Item("UsrName").ColumnName = "UsrName"
                                If Not ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Contains("DUsrId") Then
                                    ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Add("DUsrId")
                                End If
                                ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId") = dsDesc.Tables("SAM_tUsr_h").Rows(0)("UsrName")

                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' FuncSAM_sSelUTRest returns the stored rows for the user as XML, and
                            ' FnXMLInAttrFrmt turns them into the string kept in Address_GrdXml.
                            DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelUTRest(struniqueid, strScrMnVal), "")
                            If DsSel.Tables.Count > 0 Then

                                ds.Tables(1).Rows(0)("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(DsSel)
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, modestr, StrOprBrID, "N", "N")
                                Dim dsRecMod As New DataSet
                                StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("UsrId"))
                                If StrLclRet(0) = "-1" Then
                                    dsRecMod = objTDll.FnXMLToDS(StrLclRet(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecMod.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecMod.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecMod.Tables(0).Rows(0)("LstModDt"))
                                End If
                                Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                                If Ret(0) = "-1" Then

                                    dsDesc = objTDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "SAM_tUsr_h"
                                    dsDesc.Tables("SAM_tUsr_h").Columns.Item("UsrName").ColumnName = "UsrName"
                                    If Not ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Contains("DUsrId") Then
                                        ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Add("DUsrId")
                                    End If
                                    ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId") = dsDesc.Tables("SAM_tUsr_h").Rows(0)("UsrName")

                                End If
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                ' With no stored rows, only the user name is filled in and success
                                ' is still returned.
                                Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                                If Ret(0) = "-1" Then

                                    dsDesc = objTDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "SAM_tUsr_h"
                                    dsDesc.Tables("SAM_tUsr_h").Columns.Item("UsrName").ColumnName = "UsrName"
                                    If Not ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Contains("DUsrId") Then
                                        ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Add("DUsrId")
                                    End If
                                    ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId") = dsDesc.Tables("SAM_tUsr_h").Rows(0)("UsrName")

                                End If
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        End If
                    End If
                    Return StrLclRet
                End If
            ElseIf modestr = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' N validates the user id through FnChkValidUsrIDBL; on "-1" the checker's message
                ' text is kept and the user name is filled in.
                StrLclRet = objBL.FnChkValidUsrIDBL(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "-1"
                    Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                    If Ret(0) = "-1" Then

                        dsDesc = objTDll.FnXMLToDS(Ret(1), "")
                        dsDesc.Tables(0).TableName = "SAM_tUsr_h"
                        dsDesc.Tables("SAM_tUsr_h").Columns.Item("UsrName").ColumnName = "UsrName"
                        If Not ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Contains("DUsrId") Then
                            ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Add("DUsrId")
                        End If
                        ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId") = dsDesc.Tables("SAM_tUsr_h").Rows(0)("UsrName")

                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf modestr = "G" Then
                ' The draft row's first cell holds the screen XML saved by NF or GF. The key is
                ' written back into the restored data so that a later GF or GC addresses the same
                ' draft.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                ' With no draft row the screen data is returned with status "0".
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If
                StrLclRet(0) = "0"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf modestr = "U" Then
                ' U addresses the queued entry by HDU_PK_ID; the user id comes from the queued
                ' copy, not the request, and the reply is built from that copy.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                strScrMnVal = dssnew.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("UsrId")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, modestr, StrOprBrID, "N", "N")
                Dim dsRecMod As New DataSet
                StrLclRet = objDAL.FnFetchRecStatus(struniqueid, dssnew.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("UsrId"))
                If StrLclRet(0) = "-1" Then
                    dsRecMod = objTDll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecMod.Tables(0).Rows(0)("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecMod.Tables(0).Rows(0)("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecMod.Tables(0).Rows(0)("LstModDt"))
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet
            ElseIf modestr = "H" Then
                ' H reads history rows by HDU_PK_ID into the grid; when no tables come back, the
                ' grid is left unchanged.
                DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelUTRest_H(struniqueid, strPKID), "")
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    ds.Tables(1).Rows(0)("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, modestr, StrOprBrID, "N", "N")
                    Dim dsRecMod As New DataSet
                    StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("UsrId"))
                    If StrLclRet(0) = "-1" Then
                        dsRecMod = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecMod.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecMod.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecMod.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            ElseIf modestr = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' V validates the same way M does, then shows the stored rows; its P001 text is
                ' read in "en-US".
                StrLclRet = objBL.FnChkValidUSRBLM(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                If StrLclRet(0) = "-1" Then
                    DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelUTRest_VW(struniqueid, strScrMnVal), "")
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        ds.Tables(1).Rows(0)("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, modestr, StrOprBrID, "N", "N")
                        Dim dsRecMod As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("UsrId"))
                        If StrLclRet(0) = "-1" Then
                            dsRecMod = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecMod.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecMod.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecMod.Tables(0).Rows(0)("LstModDt"))
                        End If
                        Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                        If Ret(0) = "-1" Then

                            dsDesc = objTDll.FnXMLToDS(Ret(1), "")
                            dsDesc.Tables(0).TableName = "SAM_tUsr_h"
                            dsDesc.Tables("SAM_tUsr_h").Columns.Item("UsrName").ColumnName = "UsrName"
                            If Not ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Contains("DUsrId") Then
                                ds.Tables("SAM_tUsrTimeRstrct_h").Columns.Add("DUsrId")
                            End If
                            ds.Tables("SAM_tUsrTimeRstrct_h").Rows(0)("DUsrId") = dsDesc.Tables("SAM_tUsr_h").Rows(0)("UsrName")

                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        ' With no rows to view, the status is "0" and P019 is appended.
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                End If
            End If
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function


    ''' <summary>
    ''' Sets evTASKNAME from the IsParent flag of the first row, True choosing "TopLevel D" and any
    ''' other value "TopLevelEn", and answers "-1". No return type is declared, so the String array
    ''' comes back typed as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)


        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet

    End Function
    ''' <summary>
    ''' Checks the user id through FnChkValidUsrId. An answer of "-1" hands over to checkUidexist1,
    ''' which runs the same check again; any other answer returns "0" with V017 appended.
    ''' </summary>
    Private Function checkUidexist(ByVal UsrId As String, ByVal strXml As String, ByVal struniqueid As String)
        Try
            objBL.ScrXmlCaption = _ScrXmlCaption
            StrLRet = objBL.FnChkValidUsrId(UsrId, strXml, struniqueid)
            If StrLRet(0) = "-1" Then
                Return checkUidexist1(UsrId, strXml, struniqueid)
            Else

                StrLRet(0) = "0"
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objttdev.FNReadResource("V017", strlang, "MSG"), "")
                StrLRet(1) = strerrmsg
                Return StrLRet


            End If
        Catch ex As Exception

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Inverts the check: "-1" from FnChkValidUsrId becomes "0" with V017 appended, and any other
    ''' answer becomes "-1" with element 1 left as the checker returned it.
    ''' </summary>
    Private Function checkUidexist1(ByVal UsrId As String, ByVal strXml As String, ByVal struniqueid As String) As String()
        Try
            objBL.ScrXmlCaption = _ScrXmlCaption

            StrLclRet = objBL.FnChkValidUsrId(UsrId, strXml, struniqueid)
            If StrLclRet(0) = "-1" Then

                StrLclRet(0) = "0"
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objttdev.FNReadResource("V017", strlang, "MSG"), "")
                StrLclRet(1) = strerrmsg
                Return StrLclRet

            Else
                StrLclRet(0) = "-1"
                Return StrLclRet


            End If


        Catch ex As Exception

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a String column named ItmName to the first table and sets it in the first row.
    ''' DataColumnCollection.Add throws on a name that is already present, so each name can be added
    ''' once per DataSet, and DSet needs at least one row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Property"
    ''' <summary>
    ''' The caption is passed to the validation layer before each check.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' In the insert and modify paths, decides whether an entry is first queued under a parent
    ''' menu; an unset or empty value skips that step.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' Content stored with the entry queued under the parent menu.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    Private _ParentMnuId, _ParentScrId, _ParentXML As String

    ''' <summary>
    ''' Every XML parse in this class reads this schema, and it is also handed to the business and
    ''' data layers, so set it before calling the public methods.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)

            _ScrXmlSchema = Value
        End Set
    End Property

#End Region

End Class
End Namespace
