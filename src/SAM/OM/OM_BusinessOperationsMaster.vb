Imports System.Xml

Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess

Namespace SAM.OM

    Partial Public Class OM_BusinessOperationsMaster

#Region "Global Variable Declaration"
        ''' <summary>
        ''' Supplies the connection string through GetCnStr; each method that opens a connection
        ''' reads it again rather than caching it, except that strconn also keeps the last value.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Business-rule object used for FnOprIdchk, FnGridvalidation and FnChkExists; its
        ''' ScrXmlSchema and ScrXmlCaption are copied from this class just before each use, so they
        ''' follow whatever the caller set on this instance.
        ''' </summary>
        Dim objBL As New WELNONO.SAM.BL.clsBL_BusOprMaster
        ''' <summary>
        ''' Draft store used by the "NF"/"GF" save, the "GC" draft deletion and the "G" fetch;
        ''' drafts are addressed by the HDU_PK_ID value kept in strPKID.
        ''' </summary>
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Data-access object for the master insert, update, select, delete and status calls; its
        ''' ScrXmlSchema is set from this class before the write calls.
        ''' </summary>
        Dim objdal As New WELNONO.SAM.DAL.clsDAL_BusOprMaster
        Dim objWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Converts between DataSet and XML in both directions and reads message text by code and
        ''' language through FNReadResource.
        ''' </summary>
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Parses each incoming message into ds and ColnEntVar, serialises them back into the
        ''' reply, and appends coded messages to strerrmsg.
        ''' </summary>
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Dataset XML captured in FnSetToDB after the branch has been written into TBLCONTROL; the
        ''' draft branch stores this snapshot.
        ''' </summary>
        Dim passval As String
        ''' <summary>
        ''' Entity values keyed by names such as "evOprtnTag" or "evBrId", filled by each parse and
        ''' serialised back with ds into every reply, so any value changed through
        ''' FnChngEntColValues during a call reaches the screen.
        ''' </summary>
        Dim ColnEntVar() As Collection

        ''' <summary>
        ''' Screen dataset shared by the public methods; each of them re-fills it from its own
        ''' message at the start, and FnRtnListItem replaces it with its lookup result.
        ''' </summary>
        Dim ds As DataSet
        Dim dsreturn As DataSet
        Dim mode As String
        Private Dsparam As DataSet = New DataSet
        Dim Returnval As String
        Dim StrFetch As String
        Dim StrRetDet As String
        Dim StrRetSetDet As String
        Dim dsDet As DataSet
        Dim dsSetDet As DataSet
        Dim strerrmsg As String

        ''' <summary>
        ''' Schema passed to every parse and to objBL and objdal; it must be set through
        ''' ScrXmlSchema before any public method runs, since every parse depends on it.
        ''' </summary>
        Dim _ScrXmlSchema As String
        Private strconn As String
        Dim dsdraft As DataSet = New DataSet
        ''' <summary>
        ''' Three-element array (indexes 0 to 2, as VB bounds are inclusive). Index 0 holds the
        ''' status, where "-1" is the value that leads to a commit and "0" a failure, and index 1
        ''' holds the reply XML or message.
        ''' </summary>
        Dim StrRet(2) As String
        Dim strScreen As String
        ''' <summary>
        ''' Working result array with the same layout as StrRet; most BL, DAL and queue calls assign
        ''' their result to it, and several methods return it directly to the caller.
        ''' </summary>
        Private StrLclRet(2) As String
        Private StrVldRet(2) As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        ''' <summary>
        ''' Key that ties together the create, begin, commit, rollback and close calls on objtxn;
        ''' each public method that opens a connection rebuilds it from the current message.
        ''' </summary>
        Dim struniqueid As String
        ''' <summary>
        ''' Operation id of the record being worked on, used as the record key for the queue and
        ''' draft calls.
        ''' </summary>
        Dim strScrMnVal As String
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        ''' <summary>
        ''' Connection and transaction manager addressed by a string key; the same key has to be
        ''' used to create, begin, commit or roll back and close, which is why struniqueid is built
        ''' before any of those calls.
        ''' </summary>
        Dim objtxn As New DAComCon
        Dim strtxnflag As String
        Dim strScrChangXML As String
        ''' <summary>
        ''' HDU_PK_ID from TBLCONTROLDEF, the key by which drafts are deleted or fetched and queued
        ''' records are fetched in "U" mode.
        ''' </summary>
        Dim strPKID As String
        ''' <summary>
        ''' Unauthorised-queue object: approval check, insert, update, fetch, approve, reject and
        ''' delete of queued records.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim dsby As DataSet = New DataSet
        Dim strlang As String
        Dim strscreenxml As String
        Dim strMsgID As String
        Dim ds1 As DataSet = New DataSet
        Dim dssupd As DataSet = New DataSet
        ''' <summary>
        ''' History flag passed to the DAL insert and update calls; it is "Y" or "N" depending on
        ''' the path, and on the direct insert path it comes from FnIsHistory.
        ''' </summary>
        Dim strhist As String
        Dim strTblName As String
        Dim dss As DataSet = New DataSet
        Dim dssnew As DataSet = New DataSet
        Dim _ScrXmlCaption As String
        Dim dssel As DataSet = New DataSet
        ''' <summary>
        ''' Edit flag passed to the DAL update: "Y" for modifications, "R" for rejection and "N"
        ''' when an approval is applied.
        ''' </summary>
        Dim stredit As String
        ''' <summary>
        ''' Set True once a branch has begun its transaction and back to False after commit or
        ''' rollback.
        ''' </summary>
        Dim blntxnflag As Boolean = False
        ''' <summary>
        ''' Set to "0" only on the direct-insert path of FnSetToDB, where it selects message P020
        ''' rather than P006.
        ''' </summary>
        Dim strapprove As String
#End Region

        ''' <summary>
        ''' Prepares the initial screen XML without touching the database. It parses the message
        ''' into a DETAIL dataset and the entity collection, sets evTASKNAME to
        ''' "DisableSettlementDet", copies the caller's branch into TBLCONTROL and serialises both
        ''' back, returning "-1" with that XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String) As String()

            Try
                Dim dsLcl As DataSet = New DataSet

                Dim strBranch As String
                Dim StrTmp(2) As String


                dsLcl.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsLcl, strerrmsg, _ScrXmlSchema)
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "DisableSettlementDet")
                strBranch = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                ' The incoming XML must contain a TBLCONTROL row; with none, Rows(0) raises an
                ' IndexOutOfRangeException that the Catch rethrows.
                dsLcl.Tables("TBLCONTROL").Rows(0).Item("BrId") = strBranch
                StrTmp(0) = "-1"
                ' ColnEntVar is serialised after the task-name change, so the new evTASKNAME value
                ' travels back to the screen with the data.
                StrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsLcl, strerrmsg)

                Return StrTmp

            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Saves the screen according to evOprtnTag: "NC"/"GC" insert, "MC" modify, "NF"/"GF"
        ''' draft, "R" reject and "A" approve. Each branch opens a connection and a read-uncommitted
        ''' transaction under struniqueid, makes its BL, DAL, queue or draft calls, appends a
        ''' process or error message, then commits when the status is "-1" and rolls back otherwise.
        ''' An exception rolls back and rethrows, and Finally always closes the connection.
        ''' allowoverride is passed unchanged to the DAL insert and update. A tag matching no branch
        ''' returns Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try

                ' Everything below reads ds and ColnEntVar, so this parse must come first; a
                ' message lacking SAM_tBusnsOprtnMst or TBLCONTROLDEF rows fails at the Rows(0)
                ' reads that follow.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema) 'ByRef
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrID")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Dim strCrtdTm As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                Dim strmenuid As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                ' The key is a plain concatenation with no separator, e.g. screen "S1", user "U1"
                ' and time "T1" give "S1U1T1"; it opens, commits and closes the transaction and is
                ' also handed to every BL, DAL, queue and draft call below.
                struniqueid = strScreen + strCrtdBy + strCrtdTm
                strScrMnVal = ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                Dim strBranch As String
                strBranch = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The branch is written into TBLCONTROL before passval is built on the next line,
                ' so a stored draft carries the caller's branch.
                ds.Tables("TBLCONTROL").Rows(0).Item("BrId") = strBranch

                passval = objTDll.FnDSToXML(ds)

                ' Both tags follow the same insert path; "GC" additionally deletes the draft
                ' identified by strPKID after the insert.
                If mode = "NC" Or mode = "GC" Then
                    ''New Creation
                    ''Create connection
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, objBbkConfig.GetCnStr)
                    ' The transaction is begun before validation, so the validation calls below
                    ' already run under this key.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncomitted)

                    ''Perform validations
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' FnOprIdchk receives the screen XML rebuilt from ColnEntVar and ds, while
                    ' FnGridvalidation receives the bare dataset XML; a "0" from either ends the
                    ' save with that message.
                    StrLclRet = objBL.FnOprIdchk(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                    ' The failure text becomes strerrmsg and is embedded in the rebuilt screen
                    ' XML; this return skips the commit or rollback further down, and the Finally
                    ' block only closes the connection.
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"

                        Return StrLclRet
                    End If

                    StrLclRet = objBL.FnGridvalidation(struniqueid, objTDll.FnDSToXML(ds))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"

                        Return StrLclRet
                    End If
                    ''Call the dal to perform the updations
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' FnChkApprv decides the path: "0" inserts straight into the master with
                    ' history from FnIsHistory and sets strapprove; any other status inserts with
                    ' history "N" and also queues the screen XML through FnInsertUnAuth.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strmenuid)

                    If StrLclRet(0) = "0" Then
                        strapprove = "0"
                        stredit = "Y"

                        strhist = FnIsHistory(struniqueid, strScreen, strmenuid)

                        ' dsby is a copy of ds whose first table gains LSTMODDT and LSTMODBY
                        ' columns holding the log date and user, so ds itself keeps its original
                        ' columns for the reply.
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        ' The DAL receives the original strXml argument as it arrived, not XML
                        ' rebuilt from ds.
                        StrLclRet = objdal.FuncSAM_sBusMaster_Ins(struniqueid, strXml, strhist, allowoverride)
                    Else
                        strhist = "N"
                        StrLclRet = objdal.FuncSAM_sBusMaster_Ins(struniqueid, strXml, strhist, allowoverride)
                        strScrChangXML = objTDll.FnDSToXML(ds)
                        ' FnInsertUnAuth's result goes to StrRet, so only the insert status in
                        ' StrLclRet chooses the message and the commit.
                        StrRet = objuna.FnInsertUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch, "", strCrtdBy, strCrtdDt, strScrChangXML)
                    End If

                    If mode = "GC" Then
                        ' The draft deletion also writes to StrRet, so its outcome does not affect
                        ' the commit decision below.
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    End If
                    strscreenxml = objTDll.FnDSToXML(ds)

                    If StrLclRet(0) = "-1" Then
                        ' strapprove "0" selects P020, anything else P006; both are read in the
                        ' user's browser language, whereas E001 is always read in "en-US".
                        If strapprove = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    ' Only a "-1" from the insert commits; otherwise the transaction opened under
                    ' struniqueid is rolled back.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        blntxnflag = False
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        blntxnflag = False
                    End If

                    Return StrLclRet

                ElseIf mode = "MC" Then
                    ''Modify Creation
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' Unlike the insert path, the modify path runs no objBL validation before
                    ' writing.
                    strconn = objBbkConfig.GetCnStr
                    ''Create connection
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncomitted)
                    blntxnflag = True
                    strtxnflag = "Y"

                    ' FnChkApprv "0" updates the master directly with edit "Y" and history "Y".
                    ' Otherwise FnFetchFrmUnAuth is consulted: "0" leads to an update with history
                    ' "N" and a new queue entry from FnInsertUnAuth, and any other result replaces
                    ' the existing entry through FnUpdateUnAuth. On the queued paths the status
                    ' that decides commit comes from the queue call.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strmenuid)
                    If StrLclRet(0) = "0" Then

                        stredit = "Y"
                        strhist = "Y"

                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncSAM_sBusMaster_Upd(struniqueid, strXml, allowoverride, stredit, strhist)
                    Else
                        ' The screen XML is captured from ds before the queue calls, so the queued
                        ' entry reflects the incoming screen.
                        strscreenxml = objTDll.FnDSToXML(ds)
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch)
                        If StrRet(0) = "0" Then
                            stredit = "Y"
                            strhist = "N"
                            dsby = ds.Copy
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            objdal.FuncSAM_sBusMaster_Upd(struniqueid, strXml, allowoverride, stredit, strhist)

                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch, "", strCrtdBy, strCrtdDt, strscreenxml)

                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch, "", strscreenxml, strCrtdBy, strCrtdDt)
                        End If
                    End If
                    ''Perform validations
                    If StrLclRet(0) = "-1" Then
                        ' P001 and E001 are both read in "en-US" here, regardless of strlang.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If

                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        blntxnflag = False
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        blntxnflag = False
                    End If
                    Return StrLclRet

                ElseIf mode = "NF" Or mode = "GF" Then
                    ' Save as Draft
                    strconn = objBbkConfig.GetCnStr
                    ' Drafts run no objBL validation and touch neither the master nor the queue;
                    ' only FnInsertDraft writes, and its status alone picks P005 or E001 and the
                    ' commit.
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncomitted)

                    blntxnflag = True
                    strtxnflag = "Y"

                    strscreenxml = passval
                    ' passval is the dataset XML built after the branch overwrite, so the draft
                    ' stores the data without the ColnEntVar entities.
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strmenuid, strScrMnVal, strBranch, "", strscreenxml, strCrtdBy, strCrtdDt)

                    ''Perform validations
                    If StrLclRet(0) = "-1" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If

                    ''Commit
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        blntxnflag = False
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        blntxnflag = False
                    End If

                    Return StrLclRet

                ElseIf mode = "R" Then
                    ''Rejection
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    strconn = objBbkConfig.GetCnStr
                    ''Create connection
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncomitted)
                    blntxnflag = True
                    strtxnflag = "Y"
                    ''Perform the db operations
                    StrLclRet = objuna.FnReject(struniqueid, strmenuid, strScrMnVal, strBranch)
                    stredit = "R"
                    strhist = "N"
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FuncSAM_sBusMaster_Upd(struniqueid, strXml, allowoverride, stredit, strhist)
                    End If
                    ''Perform validations
                    If StrLclRet(0) = "-1" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                    ''Commit
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        blntxnflag = False
                        ' After the commit, index 0 is changed to "0" before returning, so callers
                        ' of the "R" path receive "0" together with the P004 message on success.
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        blntxnflag = False
                    End If
                    Return StrLclRet

                ElseIf mode = "A" Then
                    strconn = objBbkConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncomitted)
                    blntxnflag = True
                    strtxnflag = "Y"

                    ' FnApprove's status picks the outcome: "1" returns the queued record in index
                    ' 1 and applies it; "2" uses P003 and is turned into "-1" so it commits; "3"
                    ' uses P007 and "4" or "5" use P008, and these three are rolled back because
                    ' their status is not "-1".
                    StrLclRet = objuna.FnApprove(struniqueid, strmenuid, strScrMnVal, strBranch, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "1" Then

                        ' Assign original xml to screen dataset and call Update function
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        ' ds is replaced by a copy of the queued screen, so both the update and
                        ' the final reply use the approved data instead of what the approver's
                        ' screen sent.
                        ds = ds1.Copy

                        ' The loop starts at 1 to skip the column holding the nested XML; e.g.
                        ' with four columns, columns 1 to 3 become new string columns on
                        ' ds.Tables(0) through FnAssignToDS, which fails if ds already has a
                        ' column of that name.
                        For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i))
                        Next

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        stredit = "N"
                        strhist = "Y"
                        ' The update receives XML rebuilt from ColnEntVar and the approved ds,
                        ' with edit "N" and history "Y".
                        StrLclRet = objdal.FuncSAM_sBusMaster_Upd(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, stredit, strhist)

                        ' FnDeleteUnAuth's result is not assigned; only the update's status
                        ' chooses P003 or E014 and the commit.
                        objuna.FnDeleteUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch)


                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E014"
                        End If
                    ElseIf StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "P008"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If

                    ' Every approval outcome, including E014, is appended with type "PROCESS" and
                    ' read in "en-US".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        blntxnflag = False
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        blntxnflag = False
                    End If

                    ' The reply XML is built after the commit or rollback, from ds, which on the
                    ' "1" path now holds the queued screen data.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            Catch
                ' struniqueid is assigned right after parsing, so from that point this rollback
                ' and the close in Finally address the current call's key.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' Loads screen data according to evOprtnTag: "M" and "N" check that the record exists and
        ''' prefer a pending queued version, "V" reads the saved master with its detail and
        ''' settlement grids, "G" restores a draft and "U" loads a queued record by HDU_PK_ID. It
        ''' opens a connection under struniqueid without beginning a transaction and closes it in
        ''' Finally. Status index 0 is "-1" when data was placed in the reply and "0" with a message
        ''' when it was not.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String) As String()

            Try
                Dim mode As String
                Dim StrRetVal(2) As String

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                ' strPKID is taken from TBLCONTROLDEF here because the "G" and "U" paths look
                ' records up by it.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                strconn = objBbkConfig.GetCnStr

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Dim strBranch As String
                strBranch = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                Dim strmenuid As String
                strmenuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                Dim strCrtdTm As String
                strCrtdTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

                ds.Tables("TBLCONTROL").Rows(0).Item("BrId") = strBranch

                struniqueid = strScreen + strCrtdBy + strCrtdTm
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                blntxnflag = True
                objuna.FuncInitComp()
                strScrMnVal = ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId")


                ' FnChkExists "0" returns its message with status "0"; on "-1" a pending queued
                ' version is tried before the saved record.
                If mode = "M" Then
                    'On F10 mode
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkExists(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    If StrLclRet(0) = "-1" Then
                        Dim UnAuthDs As New DataSet
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch)
                        ' A status other than "0" means the queue returned a record: its outer
                        ' table's row 0, column 0 holds the screen XML, which is parsed into
                        ' UnAuthDs and copied field by field over ds.
                        If Not StrLclRet(0) = "0" Then
                            dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")

                            UnAuthDs = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")

                            ''CODE ADDED TO ASSIGN THE UNAUTH XML DS TABLE VALUES TO THE XML FIELDS
                            ds.Tables(0).Rows(0).Item("OprtnId") = UnAuthDs.Tables(0).Rows(0).Item("OprtnId")
                            ' Tables are addressed by position, so both the incoming XML and the
                            ' queued XML must list the master table first and the control table
                            ' holding the grid XML second.
                            ds.Tables(0).Rows(0).Item("PrdId") = UnAuthDs.Tables(0).Rows(0).Item("PrdId")
                            ds.Tables(0).Rows(0).Item("OprtnName") = UnAuthDs.Tables(0).Rows(0).Item("OprtnName")
                            ds.Tables(0).Rows(0).Item("OprtnTypeID") = UnAuthDs.Tables(0).Rows(0).Item("OprtnTypeID")
                            ds.Tables(0).Rows(0).Item("OprtnType") = UnAuthDs.Tables(0).Rows(0).Item("OprtnType")
                            ds.Tables(1).Rows(0).Item("OperationDetails_GrdXml") = UnAuthDs.Tables(1).Rows(0).Item("OperationDetails_GrdXml")
                            ds.Tables(1).Rows(0).Item("SettlementDetails_GrdXml") = UnAuthDs.Tables(1).Rows(0).Item("SettlementDetails_GrdXml")

                            ' A "-1" from FuncGetOprStatus carries SendToEdit, LstModBy and
                            ' LstModDt, which are copied into the evRecModifiedStatus,
                            ' evModifiedBy and evModifiedDate entities before the reply is
                            ' serialised.
                            StrRetVal = objdal.FuncGetOprStatus(struniqueid, strScrMnVal)
                            If StrRetVal(0) = "-1" Then
                                Dim DsUnAuth As New DataSet
                                DsUnAuth = objTDll.FnXMLToDS(StrRetVal(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsUnAuth.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsUnAuth.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsUnAuth.Tables(0).Rows(0).Item("LstModDt"))
                                DsUnAuth = Nothing
                            End If

                            Dim dsOption As New DataSet
                            Dim intTemp As Integer
                            ' The next ids are grid row count plus one: e.g. a queued operation
                            ' grid with 3 rows sets OptnID 4 in the control table and OptnID and
                            ' SeqNo 4 in table 2; the settlement grid count sets SetlmntID and SNo
                            ' the same way. This matches the ids only when they run 1 to n; the
                            ' "N" path uses the last row's value plus one instead.
                            dsOption = objTDll.FnXMLToDS(ds.Tables(1).Rows(0).Item("OperationDetails_GrdXml"), "")
                            intTemp = dsOption.Tables(0).Rows.Count + 1
                            ds.Tables(1).Rows(0).Item("OptnID") = intTemp
                            ds.Tables(2).Rows(0).Item("OptnID") = intTemp
                            ds.Tables(2).Rows(0).Item("SeqNo") = intTemp
                            dsOption = New DataSet
                            intTemp = 0

                            dsOption = objTDll.FnXMLToDS(ds.Tables(1).Rows(0).Item("SettlementDetails_GrdXml"), "")
                            intTemp = dsOption.Tables(0).Rows.Count + 1
                            ds.Tables(1).Rows(0).Item("SetlmntID") = intTemp
                            ds.Tables(3).Rows(0).Item("SNo") = intTemp

                        Else
                            ' Without a pending record, the saved master, detail and settlement
                            ' rows are read; a result with more than two tables counts as found.
                            dssel = objTDll.FnXMLToDS(objdal.FuncSAM_sSelBODetl(struniqueid, ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId"), ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("PrdId")), "")
                            If dssel.Tables.Count > 2 Then

                                Dim dsOKM As DataSet = New DataSet

                                Dim dsReturnnew As DataSet = New DataSet
                                Dim dsSetDetnew As DataSet = New DataSet
                                Dim OMReader As DataTable = New DataTable
                                Dim dtBMaster As DataTable = New DataTable
                                Dim dtODetl As DataTable = New DataTable
                                Dim dtSOptns As DataTable = New DataTable
                                Dim dtTLControl As DataTable = New DataTable
                                Dim dtTLCtrlDef As DataTable = New DataTable
                                Dim dtOMTask As DataTable = New DataTable

                                ' The reply dataset is named DETAIL and receives six tables in
                                ' this order: master, TBLCONTROL, operation details, settlement
                                ' options, TBLCONTROLDEF and TBLOMTASK. Each is a Copy because a
                                ' DataTable can belong to only one DataSet, and adding an original
                                ' would raise an ArgumentException.
                                dsOKM.DataSetName = "DETAIL"
                                dtBMaster = dssel.Tables("SAM_tBusnsOprtnMst").Copy
                                dtTLControl = ds.Tables("TBLCONTROL").Copy
                                dtODetl = dssel.Tables("SAM_tBusnsOprtnDetls").Copy
                                dtSOptns = dssel.Tables("SAM_tBusnsSetlmntOptns").Copy
                                dtTLCtrlDef = ds.Tables("TBLCONTROLDEF").Copy
                                dtOMTask = ds.Tables("TBLOMTASK").Copy
                                dsOKM.Tables.Add(dtBMaster)
                                dsOKM.Tables.Add(dtTLControl)
                                dsOKM.Tables.Add(dtODetl)
                                dsOKM.Tables.Add(dtSOptns)
                                dsOKM.Tables.Add(dtTLCtrlDef)
                                dsOKM.Tables.Add(dtOMTask)

                                ' Second copies of the two grid tables are needed because the
                                ' first copies now belong to dsOKM; renamed ITEMDET, they are
                                ' serialised by FnXMLInAttrFrmt into the TBLCONTROL grid columns.
                                Dim dtODetl1 As New DataTable
                                Dim dtSOptns1 As New DataTable
                                dtODetl1 = dssel.Tables("SAM_tBusnsOprtnDetls").Copy
                                dtSOptns1 = dssel.Tables("SAM_tBusnsSetlmntOptns").Copy

                                dsReturnnew.Tables.Add(dtODetl1)
                                dsSetDetnew.Tables.Add(dtSOptns1)
                                dsReturnnew.Tables(0).TableName = "ITEMDET"
                                dsSetDetnew.Tables(0).TableName = "ITEMDET"

                                ' The name "SAM_tBusnsoprtnmst" differs in case from the table
                                ' added above; DataSet table lookup by name ignores case when only
                                ' one table matches, so it resolves to the same master table.
                                dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnId")
                                dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnName") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnName")
                                dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnTypeID") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnTypeID")

                                dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnType") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnType")
                                dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("PrdID") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("PrdID")
                                dsOKM.Tables("TBLCONTROL").Rows(0).Item("OperationDetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsReturnnew)
                                dsOKM.Tables("TBLCONTROL").Rows(0).Item("SettlementDetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsSetDetnew)
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOKM, strerrmsg)

                                ' Returning here skips the record-status entity update further
                                ' down, so found records go back without it on this path.
                                StrLclRet(0) = "-1"
                                Return StrLclRet
                            End If
                            ' Nothing saved was found, so status "0" and message V017 are set and
                            ' execution continues to the common reply below.
                            StrLclRet(0) = "0"

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If
                        ds.DataSetName = "DETAIL"
                        ' FnReturnRecStatusEnt fills record-status entities in ColnEntVar for this
                        ' operation, mode and branch; it has to run before FuncSetXMLString on the
                        ' next line for those values to reach the reply.
                        objWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strmenuid, strScrMnVal, ColnEntVar, mode, strBranch, "N", "N")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ' StrRet(0) mirrors StrLclRet: "0" after V017, "-1" after a queued record
                        ' was loaded.
                        If StrLclRet(0) = "0" Then
                            StrRet(0) = "0"
                        Else
                            StrRet(0) = "-1"
                        End If

                        Return StrRet

                    End If
                ElseIf mode = "V" Then 'view mode
                    'On F4 mode 
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkExists(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    StrFetch = objdal.FuncSAM_sSelBODetl(struniqueid, ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId"), ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("PrdId"))
                    dssel = New DataSet
                    dssel = objTDll.FnXMLToDS(StrFetch, "")
                    ' Both conditions count as found: more than two tables and at least one master
                    ' row.
                    If dssel.Tables.Count > 2 And dssel.Tables(0).Rows.Count > 0 Then


                        Dim dsOKM As DataSet = New DataSet

                        Dim dsReturnnew As DataSet = New DataSet
                        Dim dsSetDetnew As DataSet = New DataSet
                        Dim OMReader As DataTable = New DataTable
                        Dim dtBMaster As DataTable = New DataTable
                        Dim dtODetl As DataTable = New DataTable
                        Dim dtSOptns As DataTable = New DataTable
                        Dim dtTLControl As DataTable = New DataTable
                        Dim dtTLCtrlDef As DataTable = New DataTable
                        Dim dtOMTask As DataTable = New DataTable

                        dsOKM.DataSetName = "DETAIL"
                        dtBMaster = dssel.Tables("SAM_tBusnsOprtnMst").Copy
                        dtTLControl = ds.Tables("TBLCONTROL").Copy
                        dtODetl = dssel.Tables("SAM_tBusnsOprtnDetls").Copy
                        dtSOptns = dssel.Tables("SAM_tBusnsSetlmntOptns").Copy
                        dtTLCtrlDef = ds.Tables("TBLCONTROLDEF").Copy
                        dtOMTask = ds.Tables("TBLOMTASK").Copy
                        dsOKM.Tables.Add(dtBMaster)
                        dsOKM.Tables.Add(dtTLControl)
                        dsOKM.Tables.Add(dtODetl)
                        dsOKM.Tables.Add(dtSOptns)
                        dsOKM.Tables.Add(dtTLCtrlDef)
                        dsOKM.Tables.Add(dtOMTask)

                        Dim dtODetl1 As New DataTable
                        Dim dtSOptns1 As New DataTable
                        dtODetl1 = dssel.Tables("SAM_tBusnsOprtnDetls").Copy
                        dtSOptns1 = dssel.Tables("SAM_tBusnsSetlmntOptns").Copy

                        dsReturnnew.Tables.Add(dtODetl1)
                        dsSetDetnew.Tables.Add(dtSOptns1)


                        dsReturnnew.Tables(0).TableName = "ITEMDET"
                        dsSetDetnew.Tables(0).TableName = "ITEMDET"

                        dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnId")
                        dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnName") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnName")
                        dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnTypeID") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnTypeID")

                        dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnType") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("OprtnType")
                        dsOKM.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("PrdID") = dssel.Tables("SAM_tBusnsoprtnmst").Rows(0).Item("PrdID")
                        dsOKM.Tables("TBLCONTROL").Rows(0).Item("OperationDetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsReturnnew)
                        dsOKM.Tables("TBLCONTROL").Rows(0).Item("SettlementDetails_GrdXml") = objTDll.FnXMLInAttrFrmt(dsSetDetnew)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOKM, strerrmsg)

                        StrLclRet(0) = "-1"
                        StrRet(0) = "-1"
                        Return StrLclRet
                    End If

                    ' Not found: status "0" with message P019, but the method still continues to
                    ' fill the status entities and returns StrRet rather than StrLclRet.
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrRet(0) = "0"

                    ds.DataSetName = "DETAIL"
                    objWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strmenuid, strScrMnVal, ColnEntVar, mode, strBranch, "N", "N")
                    ' The modification entities are set after FnReturnRecStatusEnt and before the
                    ' reply is serialised, so they are included in it.
                    StrRetVal = objdal.FuncGetOprStatus(struniqueid, strScrMnVal)
                    If StrRetVal(0) = "-1" Then
                        Dim DsUnAuth As New DataSet
                        DsUnAuth = objTDll.FnXMLToDS(StrRetVal(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsUnAuth.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsUnAuth.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsUnAuth.Tables(0).Rows(0).Item("LstModDt"))
                        DsUnAuth = Nothing
                    End If

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet

                ElseIf mode = "N" Then
                    'add mode 
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkExists(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then 'exist
                        Dim UnAuthDs As New DataSet
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strmenuid, strScrMnVal, strBranch)

                        If Not StrLclRet(0) = "0" Then
                            dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")

                            UnAuthDs = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")

                            ''CODE ADDED TO ASSIGN THE UNAUTH XML DS TABLE VALUES TO THE XML FIELDS
                            ds.Tables(0).Rows(0).Item("OprtnId") = UnAuthDs.Tables(0).Rows(0).Item("OprtnId")
                            ds.Tables(0).Rows(0).Item("OprtnName") = UnAuthDs.Tables(0).Rows(0).Item("OprtnName")
                            ds.Tables(0).Rows(0).Item("OprtnTypeID") = UnAuthDs.Tables(0).Rows(0).Item("OprtnTypeID")
                            ds.Tables(0).Rows(0).Item("OprtnType") = UnAuthDs.Tables(0).Rows(0).Item("OprtnType")
                            ds.Tables(1).Rows(0).Item("OperationDetails_GrdXml") = UnAuthDs.Tables(1).Rows(0).Item("OperationDetails_GrdXml")
                            ds.Tables(1).Rows(0).Item("SettlementDetails_GrdXml") = UnAuthDs.Tables(1).Rows(0).Item("SettlementDetails_GrdXml")

                            Dim dsOption As New DataSet
                            Dim intCount As Integer
                            Dim intTemp As Integer
                            dsOption = objTDll.FnXMLToDS(ds.Tables(1).Rows(0).Item("OperationDetails_GrdXml"), "")
                            ' intCount is the last row's index, and the next OptnID is that row's
                            ' OptnID plus one: e.g. ids 1, 2 and 5 give 6, and an empty grid gives
                            ' 1.
                            intCount = dsOption.Tables(0).Rows.Count - 1

                            If intCount >= 0 Then
                                intTemp = CInt(dsOption.Tables(0).Rows(intCount).Item("OptnID")) + 1
                            Else
                                intTemp = 1
                            End If
                            ds.Tables(1).Rows(0).Item("OptnID") = intTemp

                            ds.Tables(2).Rows(0).Item("OptnID") = intTemp
                            ds.Tables(2).Rows(0).Item("SeqNo") = intTemp
                            dsOption = New DataSet
                            intCount = 0
                            intTemp = 0

                            dsOption = objTDll.FnXMLToDS(ds.Tables(1).Rows(0).Item("SettlementDetails_GrdXml"), "")
                            intCount = dsOption.Tables(0).Rows.Count - 1

                            ' The settlement id is the last row's SNo plus one, e.g. last SNo 3
                            ' gives 4, and is written to SetlmntID and SNo.
                            intTemp = CInt(dsOption.Tables(0).Rows(intCount).Item("SNo")) + 1
                            ds.Tables(1).Rows(0).Item("SetlmntID") = intTemp
                            ds.Tables(3).Rows(0).Item("SNo") = intTemp

                        Else
                            ' With no queued version, the first operation and settlement rows both
                            ' start at id 1.
                            ds.Tables(1).Rows(0).Item("OptnID") = 1
                            ds.Tables(1).Rows(0).Item("SetlmntID") = 1

                            ds.Tables(2).Rows(0).Item("OptnID") = 1
                            ds.Tables(2).Rows(0).Item("SeqNo") = 1
                            ds.Tables(3).Rows(0).Item("SNo") = 1

                        End If
                        ds.DataSetName = "DETAIL"
                        ' evRecStatus is set to "-1" before serialising, so the reply carries it
                        ' along with the ids.
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecStatus", "-1")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrRet(0) = "-1"

                        Return StrRet
                    End If


                ElseIf mode = "G" Then
                    'get from temp table 
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    ' FnGetDraft returns XML whose first table's row 0, column 0 holds the saved
                    ' screen XML; an empty table means no draft was found.
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                        ' HDU_PK_ID is written back so that a later "GC" save can delete this
                        ' draft by the same key.
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                        Return StrLclRet
                    End If

                ElseIf mode = "U" Then
                    ' for unauth rec
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                    dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    strScrMnVal = dssnew.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId")
                    objWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strmenuid, strScrMnVal, ColnEntVar, mode, strBranch, "N", "N")

                    StrRetVal = objdal.FuncGetOprStatus(struniqueid, strScrMnVal)
                    If StrRetVal(0) = "-1" Then
                        Dim DsUnAuth As New DataSet
                        DsUnAuth = objTDll.FnXMLToDS(StrRetVal(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsUnAuth.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsUnAuth.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsUnAuth.Tables(0).Rows(0).Item("LstModDt"))
                        DsUnAuth = Nothing
                    End If

                    ' The reply is built from the queued dataset, while status index 0 comes from
                    ' FnGETUnAuth.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                    Return StrLclRet
                ElseIf mode = "W" Then
                    ' fetching un auth history  
                    ' not required as there is no work flow in this module
                End If

            Catch
                Throw
            Finally

                ' The connection is closed here on every path, including the early returns and
                ' exceptions.
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function


        ''' <summary>
        ''' Deletes a business operation. Queued records for the operation id are removed first, and
        ''' only when that reports "-1" is the master deleted through objdal.FnDelete; both run in
        ''' one read-uncommitted transaction that is committed on "-1" and rolled back otherwise.
        ''' The entity collection, objtxn and struniqueid here are locals, so the class fields with
        ''' those names are left untouched, while ds and strerrmsg are still the shared fields.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
            'Delete Command 
            System.Diagnostics.EventLog.WriteEntry("a", "a")
            Dim strStatus As String
            Dim dsReturn As New DataSet
            Dim xmlvalues() As Collection
            Dim strScrMnValueVal As String
            Dim mode As String
            Dim strconn As String
            Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
            Dim ObjDbBrowse As New WELNONO.DAL_WELNONO.clsWELNONO
            Dim objUnauth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim struniqueid As String

            Try
                Dim strBranch, strBankId, strCrtdBy, strCrtdDt, strScrMnVal As String
                Dim StrLclRet(2) As String
                objXMLMsg.FuncGetXMLString(strXml, xmlvalues, ds, strerrmsg, _ScrXmlSchema)

                mode = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evOprtnTag")
                strconn = objBbkConfig.GetCnStr
                Dim strmenuid As String = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evLogDt")
                strBranch = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evBrId")
                Dim strCrtdTm As String = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evDateTime")
                strScrMnVal = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evScrId")
                ' This key starts with the menu id, unlike the screen id used by FnSetToDB and
                ' FnFetchFrmDB, so the same user and time give a different key here.
                struniqueid = strmenuid + strCrtdBy + strCrtdTm
                strlang = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evUsrBrwLang")
                strScrMnValueVal = ds.Tables("SAM_tBusnsOprtnMst").Rows(0).Item("OprtnId")
                objtxn.FuncCreateConnection(struniqueid, strconn)
                objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncomitted)

                objdal.ScrXmlSchema = ScrXmlSchema
                ' If deleting the queued records fails, FnDelete is skipped and its status flows
                ' straight into the failure branch below.
                StrLclRet = objUnauth.FnDelUnAuthRecs(struniqueid, strmenuid, strScrMnValueVal, strBranch)

                If StrLclRet(0) = "-1" Then
                    StrLclRet = objdal.FnDelete(struniqueid, strScrMnValueVal)
                End If
                If StrLclRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(xmlvalues, ds, strerrmsg)
                Else

                    ' On failure, the text in index 1 from whichever call failed becomes strerrmsg
                    ' and is wrapped in the screen XML with status "0".
                    StrLclRet(0) = "0"
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(xmlvalues, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            Catch ex As Exception
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' Returns a lookup list as dataset XML. The message is parsed only to build the connection
        ''' key from menu id, user and time; a connection is opened on the class-level objtxn, and
        ''' objconfig.FnRtnListItem fetches the list for strPurpose with two Nothing arguments. ds
        ''' is replaced by that result, so the shared screen dataset no longer holds the parsed
        ''' message afterwards.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            'list of values eg  OMRep, Org LoB--- Business Line list based on LOB selected  
            'in the xml config file in the button subcontrols,EntField:
            Dim strBankId, strCrtdBy, strCrtdDt, struniqueid As String
            Try
                Dim xmlvalues() As Collection
                Dim ObjDbBrowse As New TTDataAccess.FRW.TTDataAccess.DAComCon
                Dim objconfig As New WELNONO.DAL_WELNONO.clsWELNONO

                Dim StrLclRet() As String = New String(2) {}
                Dim mode As String
                Dim strScrMnVal As String

                objXMLMsg.FuncGetXMLString(strxml, xmlvalues, ds, strerrmsg, _ScrXmlSchema)
                mode = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evOprtnTag")
                Dim strconn As String = objBbkConfig.GetCnStr
                Dim strmenuid As String = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evLogDt")
                strScrMnVal = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evScrId")
                Dim strCrtdTm As String = objWELNONOGEN.FnRtnEntColValue(xmlvalues, "evDateTime")

                struniqueid = strmenuid + strCrtdBy + strCrtdTm
                ds = New DataSet
                objconfig.FuncInitComp()
                objtxn.FuncCreateConnection(struniqueid, strconn)

                ds = objconfig.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)

                Return objTDll.FnDSToXML(ds)

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' Parses the message into the shared fields, opens and closes a connection under the usual
        ''' key, copies schema and caption to objBL and returns "-1" with the input XML unchanged.
        ''' With no As clause the function returns Object, here holding the StrLclRet array.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            Try
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                strconn = objBbkConfig.GetCnStr

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Dim strCrtdTm As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strScreen + strCrtdBy + strCrtdTm
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet(0) = "-1"
                StrLclRet(1) = xmlstr
                ' The class field itself is returned, so a later call on this instance that writes
                ' StrLclRet(0) or StrLclRet(1) changes the array the caller holds.
                Return StrLclRet


            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        ''' <summary>
        ''' Schema set by the caller before any public method runs; it is passed to each parse and
        ''' copied to objBL and objdal.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property

        ''' <summary>
        ''' Adds ItmName as a new String column on the first table and writes ItmVal into its row 0.
        ''' The table must have a row 0 and must not already contain that column, or
        ''' DataColumnCollection.Add raises a DuplicateNameException; a Nothing value fails at
        ''' ToString. The DataSet object is changed in place, so callers see the new column on their
        ''' own reference.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Caption text copied to objBL before the validation and existence checks run.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

    End Class
End Namespace
