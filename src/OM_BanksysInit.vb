' Serves one screen's bank-setup record: each public entry point parses the request XML into the
' shared entity collection ColnEntVar and the dataset ds, acts on them, and returns a string array
' whose element 0 is a status and element 1 is the screen XML serialised again with any messages.
' FnSetToDB and FnFetchFrmDB build a connection key from menu id, user id and login time, open a
' connection and a read-uncommitted transaction under that key, and then branch on the operation
' tag to save, approve, reject, draft or fetch. A status of "-1" is the value that leads to a
' commit on the save paths. Request state is kept in instance fields, so each call overwrites what
' the previous one left. ScrXmlSchema should be set before any entry point runs, because every
' parse passes it.
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized

Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Public Class OM_BanksysInit

    Private Returnval, strFetch, strerrmsg As String

    Private objBbkConfig As New CBS_Config
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private objBL As New BL_BanksysInit
    Private objdal As New DAL_BanksysInit
    Private ObjWELNONO As New clsWELNONO
    Private objTDll As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New clsXMLMessage
    Private objSys As New StrManip
    Private objadd As New DAL_Address
    Private objtxn As New DAComCon
    Private objdraft As New DAL_Draft
    Private objuna As New TTUnAuthorized

    Private strconn As String
    ''' <summary>
    ''' Status arrays with upper bound 2, so three slots, though only slots 0 and 1 are read. Most
    ''' calls below replace the whole array with the one a data component returns, so the length
    ''' after such a call is whatever that component gave back.
    ''' </summary>
    Private StrRet(2), StrLRet(2), StrLclRet(2) As String
    Private strScreen, LoginTime As String

    ''' <summary>
    ''' struniqueid is the key handed to every objtxn, objdal, objuna and objdraft call, so all work
    ''' done during one request goes through the same named connection.
    ''' </summary>
    Private strCrtdBy, strCrtdDt, struniqueid, strScrMnVal, strmode, strscreenxml, strMsgID, strlang, passval As String
    Private strScrChangXML, strapprove, strPKID, Mode, strtxnflag, strCrtdDtTm As String
    Private straddress1, straddress As String
    Private count As Integer
    Private tranmode1, tranmode2 As Boolean
    Private _ParentMnuId As String
    Private strBnkVal, strBussDtVal, strTxnFlg As String

    ''' <summary>
    ''' Most of these are reassigned from FnXMLToDS or Copy before use, so the New instances made
    ''' here are replaced on first use.
    ''' </summary>
    Private dsby, ds1, dssupd, dsdraft, dss, dssnew, DsSel, dsnew As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' ds starts as Nothing. Every entry point passes it to FuncGetXMLString before reading it, and
    ''' the rest of the class reads the request tables (SAM_tBanksysInit, TBLCONTROLDEF,
    ''' SAM_tAddDetl) from it.
    ''' </summary>
    Private ds, dsreturn As DataSet
    Private dsobj, Dsparam, dsxml As New DataSet
    Private colparam As Collection
    ''' <summary>
    ''' Holds the entity values parsed from each request, such as evBrId, evUsrId and evOprtnTag.
    ''' Values are read by name through FnRtnEntColValue and changed through FnChngEntColValues
    ''' before the collection is serialised back into the reply.
    ''' </summary>
    Private ColnEntVar() As Collection

    ''' <summary>
    ''' Prepares the screen on first load. The request is parsed into a fresh DsTest and the session
    ''' business date is copied into BussDt of the first SAM_tBanksysInit row. The task name is set
    ''' to LowLevel and the data is returned with status "-1". No connection is opened here, and a
    ''' request with no row in that table raises an error that is rethrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String() 'Init Page

        Try


            Dim DsTest As New DataSet
            Dim strBranchId As String
            DsTest.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsTest, strerrmsg, _ScrXmlSchema)
            strBranchId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            DsTest.Tables("SAM_tBanksysInit").Rows(0)("BussDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsTest, strerrmsg)

            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the screen according to evOprtnTag. NC and GC save a new record, MC a modification, NF
    ''' and GF write or update a draft, R rejects a pending change and A approves one. Each branch
    ''' commits or rolls back the transaction it began and returns its own status array. A tag
    ''' matching none of these ends the method without an explicit return.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim strBrchId As String
            Dim strBnkName As String

            strBrchId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The primary key sent by the screen. GC uses it to delete the draft it came from and
            ' GF uses it to update that draft. FnFetchFrmDB's G branch writes it back into the
            ' draft it loads, so a draft that is reopened and then saved still carries it here.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strBnkName = ds.Tables("SAM_tBanksysInit").Rows(0)("BnkName")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBnkVal = ds.Tables("SAM_tBanksysInit").Rows(0)("BnkName")
            strBussDtVal = ds.Tables("SAM_tBanksysInit").Rows(0)("BussDt")
            ' For example, menu "M1", user "U1" and login time "T9" give the key "M1U1T9".
            struniqueid = strScreen & strCrtdBy & LoginTime
            ' Identifies the record to the pending-approval and draft stores. Bank name "ABC" and
            ' business date "D1" give "ABC|D1", so the same bank on another business date is a
            ' different entry.
            strScrMnVal = strBnkVal & "|" & strBussDtVal
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' The connection is created before the transaction begins on it. Both calls take the
            ' key, and every later data call passes the same key.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommited)

            If Mode = "NC" Or Mode = "GC" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                ' FnChkApprv decides the route. On "0" the record is inserted already marked
                ' approved; on any other status it is inserted unapproved and a pending copy is
                ' stored for an approver.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then
                    strapprove = "0"
                    ' The approval columns are added to a copy, so ds keeps its original columns
                    ' for the reply and for the pending-copy XML.
                    dsby = ds.Copy
                    ' FnAssignToDS adds a new column, so the copy must not already contain
                    ' LstApprvdDt or LstApprvdBy. A duplicate column name makes
                    ' DataTable.Columns.Add throw, and the Catch below then rolls back.
                    FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                    Dim strsuth As String
                    strsuth = "Y"
                    StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), strsuth, struniqueid, Mode, allowoverride)
                Else
                    Dim strunauth As String
                    strunauth = "N"
                    ' The unapproved insert comes first. The pending copy is written only if this
                    ' insert returned "-1", so a failed insert leaves nothing waiting for
                    ' approval.
                    StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), strunauth, struniqueid, Mode, allowoverride)
                    strScrChangXML = objTDll.FnDSToXML(ds)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

                ' A save that started from a draft removes that draft within the same transaction.
                ' Its result goes to StrRet, which the commit test below does not read.
                If Mode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                ' Commit depends only on the last status in StrLclRet. On the auto-approve path
                ' that is the insert's status. On the other path it is FnInsertUnAuth's status, or
                ' the insert's status when the insert fails and no pending copy is written.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If

                ' From here the reply is rebuilt from StrLclRet(1), and its status is always "-1"
                ' on this path, whichever way the transaction ended.
                strerrmsg = StrLclRet(1)

                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                StrLclRet(0) = "-1"

                Return StrLclRet
            ElseIf Mode = "MC" Then
                strTxnFlg = ""
                strBnkName = strCrtdBy
                Dim strsuth As String

                strsuth = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                If StrLclRet(0) = "0" Then
                    strTxnFlg = "Y"
                    ' No approval is needed, so the change is applied at once as the data layer's
                    ' "A" applies an approved one ("MC" there only marks the bank as changed).
                    StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), strsuth, struniqueid, "A", allowoverride)
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                Else

                    strScrChangXML = objTDll.FnDSToXML(ds)

                    ' Looks for a pending change already stored under this screen and key. A "0"
                    ' from this fetch leads to inserting a new pending record; any other status
                    ' leads to updating the existing one.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId)
                    ' The branch table itself is written with the MC tag before the pending record
                    ' is handled. Its status only sets strTxnFlg, because StrLclRet is overwritten
                    ' by the pending-record call that follows.
                    StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), strsuth, struniqueid, Mode, allowoverride)
                    If StrLclRet(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    If StrRet(0) = "0" Then
                        ' When a parent menu is set, its pending store is also queried. Both
                        ' outcomes of that lookup end in the same FnInsertUnAuth call, and the
                        ' lookup's own status is overwritten by it.
                        If Not _ParentMnuId = "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrchId)
                            If StrLclRet(0) = "0" Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                If StrLclRet(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If
                            Else

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                If StrLclRet(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If
                            End If
                        Else

                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                            If StrLclRet(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                        End If
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId, "", strScrChangXML, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                    End If
                    ' The message is chosen from the status of the last pending-record call: P001
                    ' on "-1", E001 on anything else.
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
                    If strTxnFlg = "Y" Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    Return StrLclRet
                End If
            ElseIf Mode = "NF" Then
                ' NF stores the whole screen as XML in the draft store under the screen and key
                ' value, so nothing is written to the branch table.
                strscreenxml = objTDll.FnDSToXML(ds)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strBrchId, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    ' P005 is reported on a successful draft write. Any other status gives E001
                    ' and a rollback below.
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
            ElseIf Mode = "GF" Then
                strscreenxml = objTDll.FnDSToXML(ds)
                ' GF overwrites the draft found by the primary key that came with the screen,
                ' passing the bank name read from the request.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strBnkName, strscreenxml, strCrtdBy, strCrtdDt)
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
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet
            ElseIf Mode = "R" Then
                Dim strunauth As String
                strtxnflag = "Y"
                ' The pending entry is rejected by screen and key value, and the record is then
                ' updated with the R flag. Both run before the status test, so a failed rejection
                ' still lets the update run inside the transaction that is later rolled back.
                StrRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strBrchId)
                strunauth = "R"
                Dim strsuth As String = "N"
                ' FnReject's status is kept in StrRet. A failed rejection or update rolls back.
                StrLclRet = objdal.FuncSAM_SBranchUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strunauth, strsuth)
                If StrRet(0) <> "-1" Then
                    StrLclRet(0) = StrRet(0)
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' After a commit the status returned for R is "0", not "-1". Callers must treat
                ' "0" as success here, unlike on the other save paths.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "0"
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf Mode = "A" Then
                strtxnflag = "Y"
                ' FnApprove returns "1" when the pending change is ready to apply. Its element 1
                ' is XML whose first cell holds the screen XML saved when the change was
                ' submitted.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strBrchId, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    ' The XML is unwrapped twice: the outer dataset first, then the screen XML
                    ' stored in its first row and column. ds is replaced with that copy, so the
                    ' insert and the reply use the approved data, not the request's.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                    ds = ds1.Copy
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strunauth As String
                    Dim strsuth As String
                    strunauth = "N"
                    strsuth = "Y"
                    StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), strsuth, struniqueid, Mode, allowoverride)
                    ' The pending entry is removed whatever the insert returned. The return value
                    ' of this call is not read.
                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                Else
                    ' Statuses other than "1" map to messages. "2" reports P003 and is turned into
                    ' "-1", so it commits. "3", "4" and "5" roll back with P007, V040 and P008.
                    ' Any other value leaves strMsgID with whatever the field already held.
                    If StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If
                End If
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If

        Catch ex As Exception
            ' Any exception rolls back under the current key and is rethrown to the caller
            ' unchanged.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            ' Finally also runs after every Return above, so the connection is closed here even on
            ' branches that never close it themselves.
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. M reads a pending change or the live
    ''' record, N echoes the request, G reads a draft, U reads a pending record, H builds the
    ''' history view and V reads the live record. It opens a transaction like FnSetToDB but never
    ''' commits one; the Finally below closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String() 'Fetch

        Try
            Dim strBrchId As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strBrchId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBnkVal = ds.Tables("SAM_tBanksysInit").Rows(0)("BnkName")
            strBussDtVal = ds.Tables("SAM_tBanksysInit").Rows(0)("BussDt")
            struniqueid = strScreen & strCrtdBy & LoginTime
            strScrMnVal = strBnkVal & "|" & strBussDtVal
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommited)
            objuna.FuncInitComp()

            If Mode = "M" Then
                ' A pending change, if there is one, takes priority over the live record, so a
                ' user editing starts from the version awaiting approval. "6" is treated as a
                ' fetch error.
                StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrchId)
                If StrRet(0) = "6" Then 'error while fetching
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", "en-US", "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet
                ElseIf StrRet(0) = "-1" Then
                    Dim dsmod As New DataSet
                    ' The pending screen XML sits in the first cell of the first table, so it is
                    ' parsed twice. An outer dataset with no tables returns status "0" with the
                    ' request data unchanged.
                    dsmod = objTDll.FnXMLToDS(StrRet(1))
                    If dsmod.Tables.Count > 0 Then
                        ds = objTDll.FnXMLToDS(dsmod.Tables(0).Rows(0).Item(0))
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrRet
                    End If
                Else

                    Dim objdetlselBRN As New DataSet
                    ' The live record is read by bank name and business date. Fields from its
                    ' first row are copied one by one onto the request's row, so columns not
                    ' listed keep the values sent by the screen.
                    objdetlselBRN = objTDll.FnXMLToDS(objdal.FuncSAM_sBanksInitSEL(struniqueid, strBnkVal, strBussDtVal))
                    If objdetlselBRN.Tables.Count > 0 Then
                        Dim dr As DataRow
                        dr = ds.Tables("SAM_tBanksysInit").Rows(0)

                        dr("PrdDescr") = objdetlselBRN.Tables(0).Rows(0)("PrdDescr")
                        dr("VerNo") = objdetlselBRN.Tables(0).Rows(0)("VerNo")
                        dr("RevisionNo") = objdetlselBRN.Tables(0).Rows(0)("RevisionNo")
                        dr("BnkName") = objdetlselBRN.Tables(0).Rows(0)("BnkName")
                        dr("BnkCurr") = objdetlselBRN.Tables(0).Rows(0)("BnkCurr")
                        dr("BussDt") = objdetlselBRN.Tables(0).Rows(0)("BussDt")
                        dr("CmpName") = objdetlselBRN.Tables(0).Rows(0)("CmpName")
                        dr("CurrRndFormat") = objdetlselBRN.Tables(0).Rows(0)("CurrRndFormat")
                        dr("EODFlag") = objdetlselBRN.Tables(0).Rows(0)("IsDenmReq")
                        dr("IsDenmReq") = objdetlselBRN.Tables(0).Rows(0)("IsDenmReq")
                        dr("BankLogo") = objdetlselBRN.Tables(0).Rows(0)("BankLogo")
                        dr("EnableNewAcctId") = objdetlselBRN.Tables(0).Rows(0)("EnableNewAcctId")
                        dr("AcctBridLength") = objdetlselBRN.Tables(0).Rows(0)("AcctBridLength")
                        dr("AcctPridLength") = objdetlselBRN.Tables(0).Rows(0)("AcctPridLength")
                        dr("AcctSeqidLength") = objdetlselBRN.Tables(0).Rows(0)("AcctSeqidLength")
                        dr("AcctSeqidGenSP") = objdetlselBRN.Tables(0).Rows(0)("AcctSeqidGenSP")
                        dr("IsDDAutoGen") = objdetlselBRN.Tables(0).Rows(0)("IsDDAutoGen")

                        dr = Nothing

                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        'if no record found then the control will come to here.
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrRet
                    End If

                End If

            ElseIf Mode = "N" Then
                ' A new entry needs no read. Schema and caption are passed to objBL, and the
                ' request is returned with status "-1".
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf Mode = "G" Then
                ' The draft's screen XML is stored in the first cell of the first row. If no such
                ' row exists, the code falls through to the final Return with the array FnGetDraft
                ' gave.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                If dsdraft.Tables.Count > 0 AndAlso dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                    ' The draft carries the key it had when saved. Writing the current key back
                    ' means a later GF or GC save reads the right key in FnSetToDB.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    ' The integer -1 is converted to the string "-1" when it is stored in the
                    ' String array.
                    StrLclRet(0) = -1
                    Return StrLclRet
                End If
            ElseIf Mode = "U" Then
                ' The pending record is read by primary key and unwrapped the same way as in M.
                ' The status returned is the one from FnGETUnAuth.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strBrchId, "N", "N")

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet
            ElseIf Mode = "W" Then

            ElseIf Mode = "H" Then

                ' The history view merges the data layer's history rows with copies of the
                ' request's TBLCONTROLDEF and SAM_tAddDetl tables. Copies are needed because a
                ' DataTable that already belongs to ds cannot be added to another DataSet.
                Dim dtHis As New DataTable
                Dim dtAdd As New DataTable
                Dim dssHis As New DataSet
                Dim col As New Collection
                col.Add(strPKID)
                dssHis = objdal.FuncSAM_sSelBranch_H(struniqueid, strPKID)
                ' Adds an empty BrHist column to the first history table; this throws if that
                ' table has no row.
                FnAssignToDS(dssHis, "BrHist", "")
                dtHis = ds.Tables("TBLCONTROLDEF").Copy
                dssHis.Tables.Add(dtHis)
                dtAdd = ds.Tables("SAM_tAddDetl").Copy
                dssHis.Tables.Add(dtAdd)
                Dim dsaddTtt As New DataSet
                Dim address As String()
                ' Address details are fetched under purpose "BRAN" with the same key value. On
                ' "-1" they replace the first cell of the copied address table's first row in
                ' attribute-format XML; otherwise the request's address data stays.
                address = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRAN", "")
                If address(0) = "-1" Then
                    dsaddTtt = New DataSet
                    dsaddTtt = objTDll.FnXMLToDS(address(1))
                    dssHis.Tables("SAM_tAddDetl").Rows(0)(0) = objTDll.FnXMLInAttrFrmt(dsaddTtt)
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssHis, strerrmsg)
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strBrchId, "N", "N")

                StrLclRet(0) = -1
                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet
            ElseIf Mode = "V" Then
                Dim DsTest As New DataSet
                ' V parses the request again, so ds holds exactly what the screen sent before the
                ' live record's fields are copied over it.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                DsTest = objTDll.FnXMLToDS(objdal.FuncSAM_sBanksInitSEL(struniqueid, strBnkVal, strBussDtVal))
                If DsTest.Tables.Count > 0 Then
                    Dim dr As DataRow
                    dr = ds.Tables("SAM_tBanksysInit").Rows(0)

                    dr("PrdDescr") = DsTest.Tables(0).Rows(0)("PrdDescr")
                    dr("VerNo") = DsTest.Tables(0).Rows(0)("VerNo")
                    dr("RevisionNo") = DsTest.Tables(0).Rows(0)("RevisionNo")
                    dr("BnkName") = DsTest.Tables(0).Rows(0)("BnkName")
                    dr("BnkCurr") = DsTest.Tables(0).Rows(0)("BnkCurr")
                    dr("BussDt") = DsTest.Tables(0).Rows(0)("BussDt")
                    dr("CmpName") = DsTest.Tables(0).Rows(0)("CmpName")
                    dr("CurrRndFormat") = DsTest.Tables(0).Rows(0)("CurrRndFormat")
                    dr("EODFlag") = DsTest.Tables(0).Rows(0)("IsDenmReq")
                    dr("IsDenmReq") = DsTest.Tables(0).Rows(0)("IsDenmReq")
                    dr("BankLogo") = DsTest.Tables(0).Rows(0)("BankLogo")
                    dr("EnableNewAcctId") = DsTest.Tables(0).Rows(0)("EnableNewAcctId")
                    dr("AcctBridLength") = DsTest.Tables(0).Rows(0)("AcctBridLength")
                    dr("AcctPridLength") = DsTest.Tables(0).Rows(0)("AcctPridLength")
                    dr("AcctSeqidLength") = DsTest.Tables(0).Rows(0)("AcctSeqidLength")
                    dr("AcctSeqidGenSP") = DsTest.Tables(0).Rows(0)("AcctSeqidGenSP")
                    dr("IsDDAutoGen") = DsTest.Tables(0).Rows(0)("IsDDAutoGen")

                    dr = Nothing
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, strBrchId, "Y", "N")

                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    'if no record found then the control will come to here.
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
            End If
            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as dataset XML. The request is parsed only to build the
    ''' key passed to FnRtnListItem, and ds is replaced by the list, so the reply contains no screen
    ''' data.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & LoginTime
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objTDll.FnDSToXML(ds)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event by toggling the task name on the LowLevel flag in the first row of
    ''' the first table: "Y" gives LowLevelVisible, anything else gives LowLevel. The control and
    ''' event names are not consulted, and the status is always "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean)

        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0)("LowLevel") = "Y" Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevelVisible")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet

    End Function


    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it on the first row. A column
    ''' that already exists, or a table with no rows, raises an exception that is rethrown. The
    ''' function sets no return value.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)


        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds audit and key columns to an address dataset by operation, then returns it as
    ''' attribute-format XML. NC and GC get creation columns plus approval columns that depend on
    ''' FnChkApprv, MC gets only the modification columns, and every operation except MC gets
    ''' PURPOSE, ID and SUBID.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Try
            Dim ds As New DataSet
            Dim dtAdds As New DataTable

            Dim TExtstr() As String
            ' The three-slot array is replaced by FnChkApprv's result before it is read.
            ReDim TExtstr(2)
            ds = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' Uses the struniqueid and strScreen fields, so it relies on a request already
                ' having set them.
                TExtstr = objuna.FnChkApprv(struniqueid, strScreen)
                If TExtstr(0) = "0" Then
                    FnAssignToDSAdd(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDSAdd(ds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDSAdd(ds, "APPROVE", "Y")
                    FnAssignToDSAdd(ds, "REJECT", "N")
                    FnAssignToDSAdd(ds, "SENDTOEDIT", "N")
                Else
                    ' FnAssignToDS and FnAssignToDSAdd have the same body, so using one here and
                    ' the other above gives the same result.
                    FnAssignToDS(ds, "LSTAPPRVDBY", "")
                    FnAssignToDS(ds, "LSTAPPRVDDT", "")
                    FnAssignToDS(ds, "APPROVE", "N")
                    FnAssignToDS(ds, "REJECT", "")
                    FnAssignToDS(ds, "SENDTOEDIT", "Y")
                End If
                FnAssignToDSAdd(ds, "CRTDBY", AccessdBy)
                FnAssignToDSAdd(ds, "CRTDDT", AccessdDt)
            ElseIf Oprtn = "MC" Then
                FnAssignToDSAdd(ds, "LSTMODBY", AccessdBy)
                FnAssignToDSAdd(ds, "LSTMODDT", AccessdDt)
            End If
            If Not Oprtn = "MC" Then
                FnAssignToDSAdd(ds, "PURPOSE", Purp)
                FnAssignToDSAdd(ds, "ID", KeyFldID)
                FnAssignToDSAdd(ds, "SUBID", SubID)
            End If
            FnAssignAddsToDS = objTDll.FnXMLInAttrFrmt(ds)
            Return FnAssignAddsToDS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same behaviour as FnAssignToDS: adds a string column to the first table, sets it on the
    ''' first row, and throws if the column already exists or there is no row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)


        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Caption passed to objBL when FnFetchFrmDB runs in mode N.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call, and to objdal before NC, GC and A saves, so it
    ''' should be set before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema

        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property


    ''' <summary>
    ''' Read only on the MC pending path, where a non-empty value also queries the parent menu's
    ''' pending store.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

End Class
