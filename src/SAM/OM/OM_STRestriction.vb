' Serves one screen's records in SAM_tScrTimeRstrctHdr, turning each XML request into calls on
' business-rule, data-access, draft and pending-queue helpers and answering with rebuilt XML.
' FnSetToDB, FnFetchFrmDB, FnInitPage and FnCallFrmUIEvent each parse the request into the shared
' context collection ColnEntVar and a DataSet, and the first two then branch on the evOprtnTag
' value. Results are string arrays: element 0 is a status code, "-1" on success and "0" on failure
' in most paths, and element 1 is the reply XML. FnSetToDB and FnFetchFrmDB open a connection
' keyed by struniqueid and close it in Finally, and FnSetToDB's writing branches run inside one
' transaction on that key. Intermediate results are kept in instance fields, so values from one
' call stay on the instance for the next.
Imports DAL_SysAdmin
Imports BL_SysAdmin
Imports WELNONO.SAM.DAL
Imports WELNONO.SAM.BL
Imports System.Data.SqlClient
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.Popup
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUtils
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Namespace SAM.OM
''' <summary>
''' ScrXmlSchema, ScrXmlCaption and the Parent properties are not read from the request. Their
''' values come from whatever was set on the instance and are passed along to the parser, objBL and
''' objDAL.
''' </summary>
Public Class OM_STRestriction

    ''' <summary>
    ''' Supplies the connection string, read with GetCnStr each time FnSetToDB or FnFetchFrmDB opens
    ''' its connection.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config()
    Dim objBL As New clsBL_STRestriction
    ''' <summary>
    ''' Works with the pending queue for this screen: approval check, fetch, insert, update, delete,
    ''' FnApprove and FnReject, all keyed by menu ids and branch.
    ''' </summary>
    Dim objuna As New TTUnAuthorized()
    Dim objdrft As New DAL_Draft()
    Dim objDAL As New clsDAL_STRestriction
    Dim ObjWELNONO As New clsWELNONO
    Dim objTDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    Dim objSys As New StrManip
    ''' <summary>
    ''' Stores, reads, updates and deletes drafts. Reads, updates and deletes address a draft by the
    ''' HDU_PK_ID key carried in TBLCONTROLDEF.
    ''' </summary>
    Dim objdraft As New DAL_Draft
    Dim objtll As New StrManip()
    Dim objttdev As New StrManip
    ''' <summary>
    ''' Holds the connection and transaction for each request, looked up by the struniqueid key
    ''' passed to every call on it.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objxml As New clsXMLMessage

    ''' <summary>
    ''' Message code picked from FnApprove's result and then looked up in the en-US resources.
    ''' </summary>
    Dim strMsgID As String
    Dim passval As String
    Dim mode As String
    Dim Returnval As String
    Dim strFetch As String
    Dim str As String
    Dim strerrmsg As String
    Private _ScrXmlSchema As String
    Dim XMLSchema As String
    Private _ScrXmlCaption As String
    Dim strconn As String
    ''' <summary>
    ''' Arrays declared with upper bound 2 have three slots; only slot 0 (status) and slot 1 (XML or
    ''' message) are used.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strScreen As String
    ''' <summary>
    ''' Main result of FnSetToDB and FnFetchFrmDB. It is reassigned from each helper call, so its
    ''' status is the last call's unless a line overwrites it.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim StrLRet(2) As String
    Dim Ret(2) As String
    Dim strCrtdBy As String
    Dim strMnuid As String
    Dim strscreenxml As String
    Dim strCrtdDt As String
    ''' <summary>
    ''' Key for the connection, the transaction and every helper call within one request.
    ''' </summary>
    Dim struniqueid As String
    Dim strScrMnVal As String
    Dim strCrtdDtTm As String
    Dim strmode As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    Dim strScrChangXML As String
    Dim strPKID As String
    Dim StrOprBrID As String
    Dim strlang As String
    Dim strDispFields As String
    Dim strapprove As String

    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Set True by a FnSetToDB step that returns "0". Most branches then choose rollback or commit
    ''' from it.
    ''' </summary>
    Dim EFlag As Boolean

    Dim DsSel As New DataSet
    Dim dssnew As New DataSet
    Dim dss1 As New DataSet
    Dim dsby As New DataSet
    Dim dshdr As New DataSet
    Dim dsDesc As New DataSet
    ''' <summary>
    ''' Request DataSet filled by FuncGetXMLString. Table 0 row 0 supplies Menu_Id, table 1 carries
    ''' the grid XML Address_GrdXml, and TBLCONTROL and TBLCONTROLDEF carry control values.
    ''' </summary>
    Dim ds As DataSet
    Dim dsreturn As DataSet
    Dim dsret As DataSet
    Dim dsdraft As DataSet
    Dim dss As DataSet
    Dim dsnew As DataSet

    Dim Dsparam As New DataSet
    Dim dssupd As New DataSet
    Dim ds1 As New DataSet

    ''' <summary>
    ''' Context values of the request (evOprtnTag, evUsrId, evBrId and others). FuncGetXMLString
    ''' fills it, FnRtnEntColValue reads it, FnChngEntColValues changes it, and every reply is
    ''' rebuilt from it.
    ''' </summary>
    Dim ColnEntVar() As Collection


    ''' <summary>
    ''' Parses the request twice: once with the screen schema into ColnEntVar and dsDetail, once
    ''' into the header DataSet dshdr. The header's evBrId can then be copied into
    ''' TBLCONTROL.HdnOprBrId before the XML is rebuilt and returned with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsDetail As New DataSet
            Dim strResult(2) As String
            dsDetail.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDetail, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, dsDetail, strerrmsg)
            ' Needs row 0 in both TBLCONTROL and the header's first table. An empty table raises
            ' an exception, which the Catch passes on unchanged.
            dsDetail.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = dshdr.Tables(0).Rows(0)("evBrId")
            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetail, strerrmsg)
            Return strResult

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Runs one save-side action chosen by evOprtnTag: NC and GC insert, MC updates, NF and GF
    ''' write drafts, R calls FnReject, A calls FnApprove. The connection opens first, and each
    ''' writing branch ends its ReadCommitted transaction with a commit or rollback before
    ''' returning. A mode that matches no branch leaves the Try without a Return, so the function
    ''' returns Nothing after the connection is closed.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' HDU_PK_ID identifies the draft row. GC deletes that draft and GF overwrites it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The header's DMenu_Id value is the display field handed to the draft and
            ' pending-queue helpers.
            strDispFields = ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("DMenu_Id")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Joins menu id, user id and request date-time, then drops the spaces. For example,
            ' "M1", "U7" and "12 30 45" give "M1U7123045". All objtxn and helper calls in this
            ' request must use this same key so they share one connection.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = StrOprBrID
            ' Menu_Id from the record itself, distinct from strMnuid, which comes from the request
            ' context. The queue helpers receive both.
            strScrMnVal = ds.Tables(0).Rows(0).Item("Menu_Id")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' The connection is opened before any branch. The Finally block closes it on every
            ' path, including the early returns.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)


            ' NC and GC share the insert path. GC also deletes the draft addressed by strPKID
            ' inside the same transaction.
            If mode = "NC" Or mode = "GC" Then

                objBL.ScrXmlSchema = _ScrXmlSchema


                objBL.ScrXmlCaption = _ScrXmlCaption


                ' A "0" here returns at once, with the check's message as the reply's error text.
                ' Only "-1" continues, and any other code falls through to the end and the method
                ' returns Nothing. Both checks run before a transaction begins.
                StrLclRet = objBL.FnChkMnuIDExists(strScrMnVal, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf StrLclRet(0) = "-1" Then
                    ' This check gets only the XML, not struniqueid. A "0" also returns before any
                    ' transaction exists, so there is nothing to roll back.
                    StrLclRet = objBL.FnChkTimeExist(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    ' FnChkApprv's code picks the path: on "0" the record is inserted with no
                    ' queue entry; on any other code it is inserted and also queued. The
                    ' transaction begins after this call, so the check is not part of the unit.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadCommitted)
                    If StrLclRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsby, "LstApprvdBy", "AUTO")

                        StrLclRet = objDAL.FuncSAM_sINSSTRest(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strerrmsg = StrLclRet(1)
                    Else
                        ' The insert runs first. If it fails, EFlag is set but the queue steps
                        ' still run, and the final rollback then undoes all of them.
                        StrLclRet = objDAL.FuncSAM_sINSSTRest(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strerrmsg = StrLclRet(1)

                        strScrChangXML = objTDll.FnDSToXML(ds)
                        ' With a parent menu set, FnFetchFrmUnAuth on the parent decides. On "0",
                        ' _ParentXML is queued under the parent menu, and if that insert returns
                        ' "-1" this screen's XML is queued under its own menu as well. On any
                        ' other code it is queued only under its own menu.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, strScrChangXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If

                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, strScrChangXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, strScrChangXML)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    End If

                    ' A rollback also undoes this draft delete. If the delete fails, E001 is
                    ' appended to StrRet(1) and the result replaces strerrmsg, discarding the
                    ' insert's message.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                            strerrmsg = objXMLMsg.FuncAppendMessage(StrRet(1), "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), vbNullString)
                        End If
                    End If


                    ' Every step that returns "0" sets EFlag, so one failure rolls back the whole
                    ' unit instead of committing part of it, and "0" is answered.
                    If EFlag Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                        StrLclRet(0) = "-1"
                    End If

                    ' strerrmsg still holds the insert's message, or the draft-delete error under
                    ' GC. Messages from the queue steps do not reach the reply.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                End If

            ElseIf mode = "MC" Then

                objBL.ScrXmlSchema = _ScrXmlSchema


                objBL.ScrXmlCaption = _ScrXmlCaption


                StrLclRet = objBL.FnChkTimeExist(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadCommitted)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objDAL.FuncSAM_sUPDSTRest(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Under the queue path, the lookup for this menu decides. On "0" the table is
                    ' updated and the screen XML queued, under the parent first when one is set,
                    ' as in the insert path. Any other code rewrites the existing entry with
                    ' FnUpdateUnAuth and leaves the table untouched.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objDAL.FuncSAM_sUPDSTRest(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If

                            Else

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strcrtdby, strcrtddt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strcrtdby, strcrtddt)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If
                End If

                ' A step that returned "0" has set EFlag and fails the reply even when a later step
                ' succeeded. The message is P001 for "-1" and E001 otherwise, read in the user's
                ' browser language.
                If EFlag Then
                    StrLclRet(0) = "0"
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' For example, update "-1" followed by a queue insert "0" sets EFlag: element 0
                ' becomes "0", E001 is appended, and the table update is rolled back with the
                ' rest.
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "NF" Then

                ' Saves the whole request DataSet as XML in a new draft, so fetch mode G can later
                ' rebuild the screen from it. On success P005 is reported.
                strscreenxml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadCommitted)

                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strcrtdby, strcrtddt)


                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "GF" Then

                ' Overwrites the draft addressed by strPKID with the current screen XML and the
                ' user and date of this request.
                strscreenxml = objTDll.FnDSToXML(ds)

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadCommitted)

                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                ' Unlike the other branches, commit or rollback here follows the draft update's
                ' own status rather than EFlag.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                Return StrLclRet

            ElseIf mode = "R" Then

                ' FnReject runs first on the menu keys, then the table update runs, both inside
                ' one transaction.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadCommitted)
                StrRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                If StrRet(0) = "0" Then
                    EFlag = True
                End If
                ' The reject result is kept in StrRet, so a failed reject or update fails the
                ' message and the status.
                StrLclRet = objDAL.FuncSAM_sUPDSTRest(struniqueid, strXml, allowoverride)
                ' For example, reject "0" then update "-1": element 0 is overwritten to "0", E001
                ' is appended, and both steps roll back. Reject "-1" then update "-1" gives P004
                ' and a commit.
                If StrRet(0) <> "-1" Then
                    StrLclRet(0) = StrRet(0)
                End If
                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), vbNullString)
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    ' After a commit, element 0 is forced to "-1", whichever message was chosen
                    ' above.
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet
               
            ElseIf mode = "A" Then

                ' Only code "1" applies the queued change to the table. Code "2" reports P014 as
                ' success with no further writes. Every other code sets EFlag, so the transaction
                ' rolls back and that code is returned as element 0.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, UdtTransactionLevel.ReadCommitted)
                StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strcrtdby, strcrtddt)
                If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "1" Then

                    ' The approval result has one row. Cell 0 holds the queued screen XML, which
                    ' becomes the new ds and replaces the request data. Each later cell is added
                    ' to ds's first table.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1))

                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0))

                    ds = ds1.Copy

                    ' For example, with three columns, columns 1 and 2 become string columns on
                    ' ds.Tables(0) holding row 0's values. A name already present makes
                    ' FnAssignToDS throw, and the Catch rolls everything back.
                    For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i))
                    Next

                    objDAL.ScrXmlSchema = _ScrXmlSchema

                    ' The update gets XML rebuilt from the approved record, not the incoming
                    ' strXml. The DAL is given the screen schema first.
                    StrLclRet = objDAL.FuncSAM_sUPDSTRest(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' The pending entry is deleted only inside the same transaction as the table
                    ' update, so the approval is either applied and dequeued together or not at
                    ' all. The delete result is kept in StrRet, so a failed update still fails the
                    ' reply.
                    StrRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then
                        EFlag = True
                        StrLclRet(0) = "0"
                    End If
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' Messages in this branch are always read in en-US, while most other branches use
                ' the user's browser language.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), vbNullString)
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                ' Under code "1" the reply is built from the approved record, because ds was
                ' replaced above.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            End If

        Catch
            ' An exception rolls back the current transaction before being rethrown. The Finally
            ' block then closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function


    ''' <summary>
    ''' Read-side counterpart of FnSetToDB. It parses the request and opens a connection on the same
    ''' kind of key but begins no transaction. It then fills the reply from the table, the pending
    ''' queue or a draft, depending on evOprtnTag (M, N, G, U, H or V). A mode matching none of
    ''' these, or a check code other than "0" or "-1", leaves the Try without a Return, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim colnLocal As New Collection
            Dim dt As New DataTable
            Dim mode As String


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDispFields = ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("DMenu_Id")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = StrOprBrID
            strScrMnVal = ds.Tables(0).Rows(0).Item("Menu_Id")

            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            objuna.FuncInitComp()

            If mode = "M" Then

                objBL.ScrXmlSchema = _ScrXmlSchema


                objBL.ScrXmlCaption = _ScrXmlCaption

                ' After the check returns "-1", FnFetchFrmUnAuth's code picks the source. "6"
                ' gives P010 with only the menu name filled in, "0" reads the stored rows from the
                ' table, and any other code takes the queued screen XML.
                StrLclRet = objBL.FnChkValidMenuBLM(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), vbNullString)
                        StrLclRet(1) = strerrmsg

                        ' FnGetDescFld's first table is renamed SAM_tMenu and its MnuName copied
                        ' into the header row's DMenu_Id. A status other than "-1" leaves DMenu_Id
                        ' as received. The same steps repeat in each read branch below.
                        Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                        If Ret(0) = "-1" Then
                            dsDesc = objTDll.FnXMLToDS(Ret(1))
                            dsDesc.Tables(0).TableName = "SAM_tMenu"
                            dsDesc.Tables("SAM_tMenu").Columns("MnuName").ColumnName = "MnuName"

                            If ds.Tables("SAM_tScrTimeRstrctHdr").Columns.Contains("DMenu_Id") = False Then
                                ds.Tables("CUS_tConstitution").Columns.Add("DMenu_Id")
                            End If

                            ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("DMenu_Id") = dsDesc.Tables("SAM_tMenu").Rows(0)("MnuName")
                        End If

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    ElseIf StrLRet(0) <> "0" Then

                        ' Cell 0 of the queue result holds the queued screen XML. Only Menu_Id and
                        ' Address_GrdXml are copied from it into ds, and the rest of the reply
                        ' stays as the request sent it.
                        dsreturn = objTDll.FnXMLToDS(StrLRet(1))

                        dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0))

                        ds.Tables(0).Rows(0)("Menu_Id") = dss1.Tables(0).Rows(0)("Menu_Id")
                        ds.Tables(1).Rows(0).Item("Address_GrdXml") = dss1.Tables(1).Rows(0).Item("Address_GrdXml")

                        ' Fills the record-status context values. The queue path passes "N" as the
                        ' first flag, where the table paths pass "Y".
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                        Dim dsrec As New DataSet
                        ' StrLclRet is reassigned here, so element 0 returned from this branch is
                        ' FnFetchRecStatus's code. On "-1", its first row supplies SendToEdit,
                        ' LstModBy and LstModDt to the context.
                        StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("Menu_Id"))
                        If StrLclRet(0) = "-1" Then

                            dsrec = objTDll.FnXMLToDS(StrLclRet(1))

                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrec.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrec.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrec.Tables(0).Rows(0).Item("LstModDt"))

                        End If

                        Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                        If Ret(0) = "-1" Then
                            dsDesc = objTDll.FnXMLToDS(Ret(1))
                            dsDesc.Tables(0).TableName = "SAM_tMenu"
                            dsDesc.Tables("SAM_tMenu").Columns("MnuName").ColumnName = "MnuName"

                            If ds.Tables("SAM_tScrTimeRstrctHdr").Columns.Contains("DMenu_Id") = False Then
                                ds.Tables("CUS_tConstitution").Columns.Add("DMenu_Id")
                            End If

                            ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("DMenu_Id") = dsDesc.Tables("SAM_tMenu").Rows(0)("MnuName")
                        End If

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else

                        ' Rows read from the table go into Address_GrdXml in FnXMLInAttrFrmt's
                        ' form. When the result has no tables, only the menu name is filled in and
                        ' "-1" is still returned.
                        DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelSTRest(struniqueid, strScrMnVal))
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy
                            ds.Tables(1).Rows(0).Item("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "Y", "N")
                            Dim dsrec As New DataSet
                            StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("Menu_Id"))
                            If StrLclRet(0) = "-1" Then

                                dsrec = objTDll.FnXMLToDS(StrLclRet(1))

                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrec.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrec.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrec.Tables(0).Rows(0).Item("LstModDt"))

                            End If

                            Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                            If Ret(0) = "-1" Then
                                dsDesc = objTDll.FnXMLToDS(Ret(1))
                                dsDesc.Tables(0).TableName = "SAM_tMenu"
                                dsDesc.Tables("SAM_tMenu").Columns("MnuName").ColumnName = "MnuName"

                                If ds.Tables("SAM_tScrTimeRstrctHdr").Columns.Contains("DMenu_Id") = False Then
                                    ds.Tables("CUS_tConstitution").Columns.Add("DMenu_Id")
                                End If

                                ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("DMenu_Id") = dsDesc.Tables("SAM_tMenu").Rows(0)("MnuName")
                            End If

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else

                            Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                            If Ret(0) = "-1" Then
                                dsDesc = objTDll.FnXMLToDS(Ret(1))
                                dsDesc.Tables(0).TableName = "SAM_tMenu"
                                dsDesc.Tables("SAM_tMenu").Columns("MnuName").ColumnName = "MnuName"

                                If ds.Tables("SAM_tScrTimeRstrctHdr").Columns.Contains("DMenu_Id") = False Then
                                    ds.Tables("CUS_tConstitution").Columns.Add("DMenu_Id")
                                End If

                                ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("DMenu_Id") = dsDesc.Tables("SAM_tMenu").Rows(0)("MnuName")
                            End If
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If
                    End If
                    Return StrLclRet
                End If

            ElseIf mode = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Uses FnChkValidMenuBL rather than the BLM check used by M and V. On "-1", the
                ' check's message becomes the reply text and only the menu name is filled in.
                StrLclRet = objBL.FnChkValidMenuBL(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "-1"
                    Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                    If Ret(0) = "-1" Then
                        dsDesc = objTDll.FnXMLToDS(Ret(1))
                        dsDesc.Tables(0).TableName = "SAM_tMenu"
                        dsDesc.Tables("SAM_tMenu").Columns("MnuName").ColumnName = "MnuName"

                        If ds.Tables("SAM_tScrTimeRstrctHdr").Columns.Contains("DMenu_Id") = False Then
                            ds.Tables("CUS_tConstitution").Columns.Add("DMenu_Id")
                        End If

                        ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("DMenu_Id") = dsDesc.Tables("SAM_tMenu").Rows(0)("MnuName")
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf mode = "G" Then

                ' Row 0, cell 0 of the draft result holds the saved screen XML, which replaces the
                ' request. HDU_PK_ID is written back so a later GF or GC addresses the same draft.
                ' With no draft row the branch does not return, and the method returns Nothing.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If


            ElseIf mode = "U" Then

                ' The pending entry addressed by strPKID supplies both the screen data and
                ' strScrMnVal. The record status and the reply therefore come from the queued copy
                ' instead of the request.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                strScrMnVal = dssnew.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("Menu_Id")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                Dim dsrec As New DataSet
                StrLclRet = objDAL.FnFetchRecStatus(struniqueid, dssnew.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("Menu_Id"))
                If StrLclRet(0) = "-1" Then

                    dsrec = objTDll.FnXMLToDS(StrLclRet(1))

                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrec.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrec.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrec.Tables(0).Rows(0).Item("LstModDt"))

                End If

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet

            ElseIf mode = "H" Then
                ' Reads rows by strPKID rather than by menu id, and writes them into the grid XML
                ' with status "-1".
                DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelSTRest_H(struniqueid, strPKID))
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    ds.Tables(1).Rows(0).Item("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "Y", "N")
                    Dim dsrec As New DataSet

                    StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("Menu_Id"))
                    If StrLclRet(0) = "-1" Then

                        dsrec = objTDll.FnXMLToDS(StrLclRet(1))

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrec.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrec.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrec.Tables(0).Rows(0).Item("LstModDt"))

                    End If

                    StrLclRet(0) = "-1"

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet

            ElseIf mode = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Validates with the same check as M, then reads through FuncSAM_sSelSTRest_VW. If
                ' rows come back, P001 is reported from the en-US resources. If none do, "0" is
                ' returned with P019 in the user's language.
                StrLclRet = objBL.FnChkValidMenuBLM(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelSTRest_VW(struniqueid, strScrMnVal))

                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        ds.Tables(1).Rows(0).Item("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), vbNullString)

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "Y", "N")

                        Dim dsrec As New DataSet
                        StrLclRet = objDAL.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0).Item("Menu_Id"))
                        If StrLclRet(0) = "-1" Then

                            dsrec = objTDll.FnXMLToDS(StrLclRet(1))

                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrec.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrec.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrec.Tables(0).Rows(0).Item("LstModDt"))

                        End If

                        Ret = objDAL.FnGetDescFld(struniqueid, strScrMnVal)
                        If Ret(0) = "-1" Then
                            dsDesc = objTDll.FnXMLToDS(Ret(1))
                            dsDesc.Tables(0).TableName = "SAM_tMenu"
                            dsDesc.Tables("SAM_tMenu").Columns("MnuName").ColumnName = "MnuName"

                            If ds.Tables("SAM_tScrTimeRstrctHdr").Columns.Contains("DMenu_Id") = False Then
                                ds.Tables("CUS_tConstitution").Columns.Add("DMenu_Id")
                            End If

                            ds.Tables("SAM_tScrTimeRstrctHdr").Rows(0)("DMenu_Id") = dsDesc.Tables("SAM_tMenu").Rows(0)("MnuName")
                        End If


                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else

                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), vbNullString)
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet

                End If


            End If

        Catch
            Throw
        Finally
            ' Closes the connection on every path, including the early returns above.
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

    End Function


    Public Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function

    ''' <summary>
    ''' Sets evTASKNAME from the IsParent value in row 0 of table 0, then echoes the request back
    ''' with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by the insert and update queueing in FnSetToDB. An empty value queues entries only
    ''' under this screen's own menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' The XML queued under the parent menu when FnSetToDB writes a parent entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets its row 0 value.
    ''' DataColumnCollection.Add throws when the name already exists, so each name can be assigned
    ''' once per DataSet. A missing row 0 also throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString

        Catch Exp As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Passed to FuncGetXMLString each time a request is parsed, and copied onto objBL and objDAL
    ''' before their calls.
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
    ''' Copied onto objBL before its existence, time and menu checks.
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
