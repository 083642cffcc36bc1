' Serves a branch-master screen: each public entry point unpacks the screen's XML message into the
' ds dataset and the ColnEntVar envelope values, runs one operation chosen by the evOprtnTag
' value, and returns a string array whose slot 0 is a status code and slot 1 the repacked XML or a
' message. FnSetToDB handles writes: create, modify, draft insert and update, reject and approve.
' FnFetchFrmDB handles loads: modification, new-id check, draft, pending record, history and view.
' FnInitPage and FnCallFrmUIEvent only adjust screen state. FnSetToDB and FnFetchFrmDB open a
' connection and transaction on objtxn under a key built from menu id, user id and login time,
' pass that key to their data calls, and close it in a Finally block. Addresses travel as XML
' inside SAM_tAddDetl and are saved separately through objadd with purpose "BRAN", after
' FnAssignAddsToDS stamps audit columns; all of this state lives in instance fields, so values set
' by one call remain for the next call on the same instance.
#Region "Imports"
Imports System.data
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config

Imports WELNONO.SAM_BL
Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Imports WELNONOFRW.FRW.TTDeveloper
Imports System.Collections.ObjectModel
#End Region

Namespace SAM_OM
Public Class OM_BranchEntity
#Region "Variable Declaration"
    ''' <summary>
    ''' Supplies the connection string through GetCnStr, which FnSetToDB and FnFetchFrmDB read just
    ''' before opening their connection.
    ''' </summary>
    Private objBbkConfig As New CBS_Config.CBS_Config
#End Region

#Region "Func declare"
    Private objBL As New clsBL_BranchEntity
    Private objdal As New clsDAL_BranchEntity
    Private ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' objTDll and objSys are separate StrManip instances; this class uses them to convert between
    ''' datasets and XML (FnDSToXML, FnXMLToDS, FnXMLInAttrFrmt) and to read localized message text
    ''' with FNReadResource.
    ''' </summary>
    Private objTDll As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN

    Private objXMLMsg As New clsXMLMessage
    Private objSys As New StrManip
    Private objadd As New DAL_Address
    ''' <summary>
    ''' Holds the connection and transaction opened by FnSetToDB and FnFetchFrmDB; each commit,
    ''' rollback and close below names it by struniqueid, so that key must not change between
    ''' opening and closing.
    ''' </summary>
    Private objtxn As New DAComCon
    Private objdraft As New DAL_Draft
    ''' <summary>
    ''' Pending-approval queue: checks whether the screen needs approval and inserts, fetches,
    ''' updates, approves, rejects or deletes pending records keyed by screen, screen branch value
    ''' and operator branch.
    ''' </summary>
    Private objuna As New TTUnAuthorized.TTUnAuthorized

#End Region

    Private Returnval As String
    Private strFetch As String
    ''' <summary>
    ''' Accumulated message text; FuncAppendMessage adds one entry per call and FuncSetXMLString
    ''' embeds it in the returned screen XML. Being a field, it is passed to FuncGetXMLString at the
    ''' start of each entry point.
    ''' </summary>
    Private strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    Private strconn As String
    ''' <summary>
    ''' Field-level three-slot array; FnCallFrmUIEvent returns it, and FnSetToDB reuses it for
    ''' secondary results such as the pending-queue insert, the draft delete and address writes.
    ''' </summary>
    Private StrRet(2) As String
    Private StrLRet(2) As String 'local string array
    Private strScreen As String
    Private LoginTime As String
    ''' <summary>
    ''' Main result of FnSetToDB and FnFetchFrmDB: slot 0 is a status code, slot 1 a message or XML
    ''' payload. In the write paths a slot 0 of "-1" is what leads to a commit, and "0" marks a
    ''' validation stop.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Built as menu id &amp; user id &amp; login time, e.g. "M1", "U7" and "1030" give "M1U71030";
    ''' it names the objtxn connection and is passed to the data calls so they work under the same
    ''' key.
    ''' </summary>
    Private struniqueid As String
    Private strScrMnVal As String
    Private strmode As String
    Private strscreenxml As String
    Private strMsgID As String
    Private strlang As String
    Private passval As String
    Private strScrChangXML As String
    Private strapprove As String
    Private strPKID As String
    ''' <summary>
    ''' Holds the evOprtnTag value that selects the branch taken in FnSetToDB and FnFetchFrmDB.
    ''' </summary>
    Private Mode As String
    Private strtxnflag As String
    Private strCrtdDtTm As String
    Private straddress1 As String
    Private straddress As String
    Private count As Integer
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean

    Private _ParentMnuId As String

#Region "Declarations of DataSet"
    Dim dsby As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim dsdraft As New DataSet
    Dim dss As New DataSet
    Dim dssnew As New DataSet
    Dim DsSel As New DataSet
    Dim dsnew As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Nothing until an entry point's FuncGetXMLString call; the code reads it right after that
    ''' call, so it relies on that call supplying the parsed request dataset. Table 0 is treated as
    ''' the branch master row.
    ''' </summary>
    Dim ds As DataSet
    Dim dsreturn As DataSet
    Dim dsobj As New DataSet
    Dim Dsparam As New DataSet
    Dim dsxml As New DataSet
    Dim colparam As Collection
#End Region
    ''' <summary>
    ''' Envelope values of the request (evBrId, evUsrId, evOprtnTag and others) read with
    ''' FnRtnEntColValue; evTASKNAME is changed in place with FnChngEntColValues, and
    ''' FuncSetXMLString serializes the collection back together with the dataset.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Prepares a fresh screen: the request XML is parsed into an empty dataset named DETAIL, the
    ''' operator's branch from evBrId is written into SAM_tBrMst and TBLCONTROL row 0, and
    ''' evTASKNAME is set to LowLevel. Both tables must arrive with a row, or Rows(0) throws.
    ''' Without an exception the result is "-1" with the repacked XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

        Try
            Dim dsDetail As DataSet
            dsDetail = New DataSet
            dsDetail.DataSetName = "DETAIL"
            Dim strBrID As String
            ' This local StrRet hides the field of the same name, so the field is left untouched
            ' by this method.
            Dim StrRet(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDetail, strerrmsg, _ScrXmlSchema)
            strBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDetail.Tables("SAM_tBrMst").Rows(0)("BrId") = strBrID
            dsDetail.Tables("TBLCONTROL").Rows(0)("OprBrID") = strBrID
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetail, strerrmsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Persists the screen according to evOprtnTag: NC and GC create, MC modifies, NF and GF insert
    ''' or update a draft, R rejects and A approves a pending record. One transaction is opened up
    ''' front; each branch decides commit or rollback from slot 0 of StrLclRet, the Catch rolls back
    ''' and rethrows, and Finally closes the connection. A tag that matches no branch reaches the
    ''' end without a Return, so the function returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Dim BrId, BrName, GLHeadId As String
        Dim addstatus As String
        Dim addstatus1 As String
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            BrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' HDU_PK_ID in TBLCONTROLDEF row 0 is the draft key used by GC to delete the draft and
            ' by GF to update it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            BrName = ds.Tables("SAM_tBrMst").Rows(0)("BrName")
            GLHeadId = ds.Tables("SAM_tBrMst").Rows(0)("GLHeadId")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & LoginTime
            ' strScrMnVal is the branch id entered on the screen, while BrId above is the
            ' operator's branch from the envelope; pending-queue calls receive both, and address
            ' rows are keyed by strScrMnVal.
            strScrMnVal = ds.Tables(0).Rows(0)("BrId")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr

            'Connection String
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The transaction is opened before the mode is examined, so validation failures pass
            ' through here too; early returns issue no commit or rollback and rely on the Finally
            ' close.
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.dalReadUnCommit)

            If Mode = "NC" Or Mode = "GC" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"

                ' An empty address stops creation with V013 and status "0" before any validation
                ' or write runs.
                If ds.Tables("SAM_tAddDetl").Rows(0)("Address") = "" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V013", "VALIDATION", objSys.FNReadResource("V013", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' FnHlevelvaldtn receives the repacked request; a slot 0 of "0" means a
                    ' validation failure whose slot 1 is already message text, which the next
                    ' check moves into strerrmsg.
                    StrLclRet = objBL.FnHlevelvaldtn(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                End If

                ' Business Validation for branch which is already maped with General ledger

                Dim StrGLvalidation(2) As String
                ' The GL check runs whatever FnHlevelvaldtn returned, using the caller's
                ' allowoverride flag; "-1" lets the insert proceed and "0" adds V018 further down.
                StrGLvalidation = objdal.FuncSAM_sValidGL(struniqueid, allowoverride, GLHeadId)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrRet(1) = "-1"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" And StrGLvalidation(0) = "-1" Then

                    ' A "0" from FnChkApprv takes the path stamped as approved by AUTO with status
                    ' "Y"; any other code inserts with status "N" and also queues the screen XML
                    ' as a pending record.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                    If StrLclRet(0) = "0" Then
                        strapprove = "0"
                        dsby = ds.Copy
                        ' The stamp columns are added to a copy, so ds keeps its original shape
                        ' for the final FuncSetXMLString.
                        FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                        addstatus = "Y"
                        StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), addstatus, struniqueid, allowoverride)
                    Else
                        addstatus1 = "N"
                        StrLclRet = objdal.FuncSAM_sBranchInsert(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), addstatus1, struniqueid, allowoverride)
                        strScrChangXML = objTDll.FnDSToXML(ds)
                        StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, BrId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                        ' A failed queue insert overrides the branch insert result, so the
                        ' rollback below covers both writes.
                        If StrRet(0) <> "-1" Then
                            StrLclRet = StrRet
                        End If

                    End If
                    ' Addresses are saved as a separate step: the XML held in the Address column
                    ' of SAM_tAddDetl row 0 is parsed, converted to attribute format and written
                    ' through objadd once per address row.
                    dsobj = ds.Copy
                    If dsobj.Tables("SAM_tAddDetl").Rows(0)("Address") <> "" Then
                        straddress = dsobj.Tables("SAM_tAddDetl").Rows(0)("Address")
                        dsobj = objTDll.FnXMLToDS(straddress, "")
                        straddress = objTDll.FnXMLInAttrFrmt(dsobj)

                        count = dsobj.Tables(0).Rows.Count
                        If dsobj.Tables(0).Rows.Count > 0 Then
                            ' The loop bound is read once, so with 2 address rows the loop runs
                            ' for 0 and 1; each pass builds its request from the whole straddress
                            ' through FnAssignAddsToDS.
                            For count = 0 To count - 1
                                strXml = FnAssignAddsToDS("BRAN", strScrMnVal, "", straddress, strCrtdDt, strCrtdBy, Mode)
                                StrRet = objadd.FuncSetToDB(struniqueid, strXml, "Y", "")
                                ' Only the first failure is recorded: once slot 0 is no longer
                                ' "-1", later address errors leave it and the E001 message alone.
                                If StrRet(0) <> "-1" And StrLclRet(0) = "-1" Then
                                    StrLclRet(0) = StrRet(0)
                                    StrLclRet(1) = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                                End If
                            Next
                        End If
                    End If
                End If

                ' A GL result of "0" appends V018; the insert was skipped above and the commit
                ' test below fails. Example: HLevel "-1" and GL "0" give V018, a rollback and
                ' status "0".
                If StrGLvalidation(0) = "0" Then

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V018", "VALIDATION", objSys.FNReadResource("V018", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg

                End If


                ' For a create from a draft, the draft keyed by strPKID is deleted whatever the
                ' earlier results were; its result is not part of the commit test below.
                If Mode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                If StrLclRet(0) = "-1" And StrGLvalidation(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)

                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                    ' Status is forced to "0" on rollback, so the caller sees a failure even when
                    ' a validation code other than "0" came back.
                    StrLclRet(0) = "0"

                End If

                ' Slot 1 holds the accumulated message text here; it moves into strerrmsg and is
                ' replaced by the repacked screen XML carrying that message.
                strerrmsg = StrLclRet(1)
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet


            ElseIf Mode = "MC" Then

                ' These locals hide the straddress field within this branch. The status pair
                ' "Y","N" goes to FuncSAM_SBranchUpdate for modification; R passes "R","N" and A
                ' passes "N","Y".
                Dim addstatus1m, addstatus2m, straddress As String
                addstatus1m = "Y"
                addstatus2m = "N"
                strtxnflag = "Y"
                straddress = ds.Tables("SAM_tAddDetl").Rows(0)("Address")
                dsxml = objTDll.FnXMLToDS(straddress, "")
                straddress = objTDll.FnXMLInEltFrmt(dsxml)
                dsxml = objTDll.FnXMLToDS(straddress, "")

                ' Modification follows the approval rule: "0" updates the branch directly with
                ' LSTMODDT and LSTMODBY stamps; otherwise the screen XML goes to the pending
                ' queue, inserted when FnFetchFrmUnAuth reports "0" and updated over the existing
                ' pending record for any other code.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                    StrLclRet = objdal.FuncSAM_SBranchUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, addstatus1m, addstatus2m)

                Else

                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, BrId)

                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, BrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, BrId, "", strscreenxml, strCrtdBy, strCrtdDt)

                    End If
                End If

                Dim dssaddmodify As New DataSet
                dssaddmodify = ds.Copy
                ' When the Address field is empty this block is skipped, so slot 1 keeps what the
                ' update or queue call returned and evTASKNAME is not changed.
                If dssaddmodify.Tables("SAM_tAddDetl").Rows(0)("Address") <> "" Then
                    Dim straddress1, straddress2 As String
                    straddress2 = dssaddmodify.Tables("SAM_tAddDetl").Rows(0)("Address")
                    dssaddmodify = objTDll.FnXMLToDS(straddress2, "")
                    straddress1 = objTDll.FnXMLInAttrFrmt(dssaddmodify)
                    Dim count1 As Integer
                    count1 = dssaddmodify.Tables(0).Rows.Count
                    If dssaddmodify.Tables(0).Rows.Count > 0 Then
                        For count1 = 0 To count1 - 1
                            strXml = FnAssignAddsToDS("BRAN", strScrMnVal, "", straddress1, strCrtdDt, strCrtdBy, Mode)
                            StrRet = objadd.FuncSetToDB(struniqueid, strXml, "Y", "")
                            ' Any result other than "-1" from objadd replaces slot 0, so a failed
                            ' address write turns a successful update into E001.
                            If StrRet(0) <> "-1" Then
                                StrLclRet(0) = StrRet(0)
                            End If
                        Next
                    End If
                    ' P001 is reported on success and E001 otherwise; both paths rebuild slot 1 as
                    ' screen XML that carries the message.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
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

                ' Commit rests on slot 0, which also carries a failed address write.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                Return StrLclRet

            ElseIf Mode = "NF" Then


                ' A new draft stores the whole screen XML under the screen, screen branch value
                ' and operator branch; P005 reports success, E001 failure, and the write commits
                ' only on "-1".
                strscreenxml = objTDll.FnDSToXML(ds)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, BrId, "", strscreenxml, strCrtdBy, strCrtdDt)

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

            ElseIf Mode = "GF" Then


                strscreenxml = objTDll.FnDSToXML(ds)
                ' Updates the existing draft identified by HDU_PK_ID, passing BrName along with
                ' the new screen XML; messages and commit follow the same rule as NF.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, BrName, strscreenxml, strCrtdBy, strCrtdDt)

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

                Dim addstatus1r, addstatus2r As String
                strtxnflag = "Y"
                ' The result of FnReject is kept in StrRet. A failed rejection or update rolls
                ' back.
                StrRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, BrId)
                addstatus1r = "R"
                addstatus2r = "N"
                ' The branch update runs whatever FnReject returned, with status pair "R","N"; its
                ' own result is then overridden by a failed rejection code.
                StrLclRet = objdal.FuncSAM_SBranchUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, addstatus1r, addstatus2r)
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

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    ' After the commit, slot 0 is set to "0", so the caller receives "0" on both
                    ' the committed and the rolled-back path; slot 1 still tells them apart
                    ' through P004 or E001.
                    StrLclRet(0) = "0"
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                Return StrLclRet

            ElseIf Mode = "A" Then

                strtxnflag = "Y"
                ' FnApprove returns a code: "1" means the pending record is applied here, "2" is
                ' reported as P003 and committed, and "3", "4" and "5" map to P007, V040 and P008
                ' and roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, BrId, strCrtdBy, strCrtdDt)
                Dim addstatus1a, addstatus2a As String
                If StrLclRet(0) = "1" Then 'approve
                    ' Slot 1 holds XML whose table 0 row 0 column 0 is the stored screen XML; that
                    ' becomes ds, and columns 1 onward of the same row are appended to it.
                    ' Example: a row with columns X, Y and Z adds Y and Z to ds table 0.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    ds = ds1.Copy
                    For intCnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(intCnt).ToString, dssupd.Tables(0).Rows(0)(intCnt))
                    Next

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    addstatus1a = "N"
                    addstatus2a = "Y"
                    StrLclRet = objdal.FuncSAM_SBranchUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, addstatus1a, addstatus2a)
                    ' The pending record is deleted after the update; its result is not part of
                    ' the commit test, which rests on the update alone.
                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, BrId)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P003"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    ' For a code outside "1" to "5", strMsgID keeps its value from an earlier call
                    ' on this instance, since it is a field.
                    strMsgID = "P008"
                End If

                ' The message text is read in the user's language strlang.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                ' Code "2" and a successful update under code "1" both arrive here as "-1" and
                ' commit; codes "3" to "5" roll back.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Return StrLclRet

            End If

        Catch
            ' Any exception rolls back the transaction before rethrowing; the Finally block then
            ' closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally

            objtxn.FuncCloseConnection(struniqueid)

        End Try


    End Function

#Region "Fetch From DB"
    ''' <summary>
    ''' Loads data for the screen by evOprtnTag: M loads a branch for modification, N checks a new
    ''' branch id, G opens a draft, U a pending record, H history rows and V the stored branch. It
    ''' opens the same keyed connection and transaction as FnSetToDB but never commits or rolls
    ''' back; Finally closes the connection. Paths that reach the end without a Return, such as W,
    ''' return Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

        Try

            Dim BrId As String
            Dim dtAdd As DataTable
            Dim StrAddDtlFetch() As String
            Dim dsAddDtl As DataSet
            Dim dtAddMst As DataTable

            Dim strAddMstFetch() As String
            Dim dsAddMst As DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            BrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            LoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & LoginTime
            strScrMnVal = ds.Tables(0).Rows(0)("BrId")
            strconn = objBbkConfig.GetCnStr
            'Connection String
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.dalReadUnCommit)
            objuna.FuncInitComp()

            If Mode = "M" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' For modification only a FnChkBranch result of "0" lets loading proceed; any
                ' other code reports V002 with status "0".
                StrLclRet = objBL.FnChkBranch(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) <> "0" Then

                    Dim strTable As String = "SAM_tBrMst"
                    Dim strColumn As String = "BrId"
                    ' The caption of SAM_tBrMst.BrId, read from ScrXmlCaption, is substituted into
                    ' the V002 text.
                    Dim strTableCaption As String = clsXMLMessage.FnReadCaption(_ScrXmlCaption, strTable, strColumn)
                    Dim strMsg As String = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strMsgWithParam As String = clsXMLMessage.FnAssgnMsgParam(strTableCaption, strMsg)

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgWithParam, "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    Dim dsunauthenticate As New DataSet
                    ' A pending record takes precedence over the stored branch: "6" reports P010,
                    ' any code other than "0" loads the pending copy, and "0" falls through to the
                    ' branch master select.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, BrId)
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        If StrLclRet(0) <> "0" Then
                            dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                            dsunauthenticate = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")
                            ' Copies 18 named columns of the pending record into the request row;
                            ' each must exist in both tables or the indexer throws.
                            ds.Tables(0).Rows(0)("BrId") = dsunauthenticate.Tables(0).Rows(0)("BrId")
                            ds.Tables(0).Rows(0)("BrName") = dsunauthenticate.Tables(0).Rows(0)("BrName")
                            ds.Tables(0).Rows(0)("BrType") = dsunauthenticate.Tables(0).Rows(0)("BrType")
                            ds.Tables(0).Rows(0)("Category") = dsunauthenticate.Tables(0).Rows(0)("Category")
                            ds.Tables(0).Rows(0)("Grade") = dsunauthenticate.Tables(0).Rows(0)("Grade")
                            ds.Tables(0).Rows(0)("IsParent") = dsunauthenticate.Tables(0).Rows(0)("IsParent")
                            ds.Tables(0).Rows(0)("HLevel") = dsunauthenticate.Tables(0).Rows(0)("HLevel")
                            ds.Tables(0).Rows(0)("LowLevel") = dsunauthenticate.Tables(0).Rows(0)("LowLevel")
                            ds.Tables(0).Rows(0)("BrRefCode") = dsunauthenticate.Tables(0).Rows(0)("BrRefCode")
                            ds.Tables(0).Rows(0)("BrLimit") = dsunauthenticate.Tables(0).Rows(0)("BrLimit")
                            ds.Tables(0).Rows(0)("BrLCy") = dsunauthenticate.Tables(0).Rows(0)("BrLCy")
                            ds.Tables(0).Rows(0)("BrMICR") = dsunauthenticate.Tables(0).Rows(0)("BrMICR")
                            ds.Tables(0).Rows(0)("StatutoryId") = dsunauthenticate.Tables(0).Rows(0)("StatutoryId")
                            ds.Tables(0).Rows(0)("BrManager") = dsunauthenticate.Tables(0).Rows(0)("BrManager")
                            ds.Tables(0).Rows(0)("Designation") = dsunauthenticate.Tables(0).Rows(0)("Designation")
                            ds.Tables(0).Rows(0)("DtofBegin") = dsunauthenticate.Tables(0).Rows(0)("DtofBegin")
                            ds.Tables(0).Rows(0)("AlterBrId") = dsunauthenticate.Tables(0).Rows(0)("AlterBrId")
                            ds.Tables(0).Rows(0)("GLHeadId") = dsunauthenticate.Tables(0).Rows(0)("GLHeadId")
                            ' The request's SAM_tAddDetl is copied so it can be added to another
                            ' dataset; its row 0 column 0 is filled with the stored addresses for
                            ' purpose "BRAN" under the screen branch id when the fetch returns
                            ' "-1", and otherwise keeps what the screen sent.
                            dtAdd = New DataTable("SAM_tAddDetl")
                            dsAddDtl = New DataSet
                            dtAdd = ds.Tables("SAM_tAddDetl").Copy
                            StrAddDtlFetch = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRAN", "")
                            If StrAddDtlFetch(0) = "-1" Then
                                dsAddDtl = New DataSet
                                dsAddDtl = objTDll.FnXMLToDS(StrAddDtlFetch(1), "")
                                dtAdd.Rows(0)(0) = objTDll.FnXMLInAttrFrmt(dsAddDtl)
                            End If
                            ' Both datasets drop SAM_tAddDetl before the copy receives the filled
                            ' table; adding a second table of that name to dss would throw, and
                            ' Remove throws if either dataset lacks it.
                            ds.Tables.Remove("SAM_tAddDetl") 'REMOVING ADD DETL
                            dsunauthenticate.Tables.Remove("SAM_tAddDetl")
                            If dsunauthenticate.Tables.Count > 0 Then
                                dss = dsunauthenticate.Copy
                                dss.Tables.Add(dtAdd)
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                StrLclRet(0) = "-1"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                            Return StrLclRet
                        End If


                        ' No pending record: the branch master is read, and an empty result
                        ' reports V017 with status "0".
                        DsSel = objTDll.FnXMLToDS(objdal.FuncSAM_sBranchSelect(struniqueid, strScrMnVal), "")
                        If DsSel.Tables.Count > 0 Then

                            ' Same address merge as on the pending path, using the address copy
                            ' from the request.
                            dtAddMst = New DataTable("SAM_tAddDetl")
                            dsAddMst = New DataSet
                            dtAddMst = ds.Tables("SAM_tAddDetl").Copy
                            strAddMstFetch = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRAN", "")

                            If strAddMstFetch(0) = "-1" Then
                                dsAddMst = New DataSet
                                dsAddMst = objTDll.FnXMLToDS(strAddMstFetch(1), "")
                                dtAddMst.Rows(0)(0) = objTDll.FnXMLInAttrFrmt(dsAddMst)
                            End If
                            ds.Tables.Remove("SAM_tAddDetl") 'REMOVING ADD DETL

                            If DsSel.Tables.Count > 0 Then
                                dss = DsSel.Copy
                                dss.Tables.Add(dtAddMst)
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                StrLclRet(0) = "-1"
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                            Return StrLclRet

                        Else
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        End If
                    End If


                End If

            ElseIf Mode = "N" Then

                ' For a new branch, a FnChkBranch result of "0" is a stop with its message in slot
                ' 1 and "-1" lets the screen continue; both return the repacked request with
                ' evTASKNAME LowLevel. Any other code falls through and the function returns
                ' Nothing.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkBranch(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf StrLclRet(0) = "-1" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "-1"
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If


            ElseIf Mode = "G" Then

                ' get from Draft db
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                ' Slot 1 wraps the draft: table 0 row 0 column 0 holds the saved screen XML, which
                ' is parsed again; HDU_PK_ID is put back so a later GF or GC call carries the
                ' draft key. With no draft rows the function returns Nothing.
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")

                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    ' The integer -1 is converted to the string "-1" on assignment.
                    StrLclRet(0) = -1
                    Return StrLclRet
                End If

            ElseIf Mode = "U" Then

                ' The pending record is fetched by HDU_PK_ID and unwrapped the same way as a
                ' draft; FnReturnRecStatusEnt receives ColnEntVar before it is serialized with the
                ' record, and slot 0 stays as FnGETUnAuth returned it.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, BrId, "N", "N")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet

            ElseIf Mode = "W" Then

            ElseIf Mode = "H" Then
                Dim dtPrimaryKey As DataTable
                Dim dtAuditTrailNew As DataTable
                Dim dstxn As DataSet
                Dim ColOParam As Collection
                Dim StrOAddRet() As String
                Dim dsOAddDtl As DataSet

                dtPrimaryKey = New DataTable
                dtAuditTrailNew = New DataTable
                dstxn = New DataSet
                ColOParam = New Collection

                ColOParam.Add(strPKID)
                ' History rows for HDU_PK_ID are read into dstxn, an empty BrHist column is
                ' appended, and copies of the request's TBLCONTROLDEF and SAM_tAddDetl are added
                ' so the screen keeps its key and address table.
                dstxn = objdal.FuncSAM_sSelBranch_H(struniqueid, strPKID)
                FnAssignToDS(dstxn, "BrHist", "")

                dtPrimaryKey = ds.Tables("TBLCONTROLDEF").Copy
                dstxn.Tables.Add(dtPrimaryKey)

                dtAuditTrailNew = ds.Tables("SAM_tAddDetl").Copy
                dstxn.Tables.Add(dtAuditTrailNew)

                dsOAddDtl = New DataSet
                StrOAddRet = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRAN", "")
                If StrOAddRet(0) = "-1" Then
                    dsOAddDtl = New DataSet
                    dsOAddDtl = objTDll.FnXMLToDS(StrOAddRet(1), "")
                    ' Stored addresses replace row 0 column 0 of the copied address table only
                    ' when the fetch returns "-1".
                    dstxn.Tables("SAM_tAddDetl").Rows(0)(0) = objTDll.FnXMLInAttrFrmt(dsOAddDtl)
                End If

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dstxn, strerrmsg)
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, Mode, BrId, "N", "N")
                StrLclRet(0) = "-1"
                ' The connection is closed here and once more by the Finally block.
                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet

            ElseIf Mode = "V" Then


                Dim dtPrimaryKey As DataTable
                Dim dstxn As DataSet
                dtPrimaryKey = New DataTable("SAM_tBrMst")
                dstxn = New DataSet

                dtPrimaryKey = ds.Tables("SAM_tBrMst").Copy

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' FnKeyvaldtn must pass before the select; "0" returns its message without reading
                ' the branch data.
                StrLclRet = objBL.FnKeyvaldtn(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                ' DsSel must hold a table with a row here, since row 0 is read before the table
                ' count check below; the same 18 columns as in mode M are copied into ds.
                DsSel = objTDll.FnXMLToDS(objdal.FuncSAM_sBranchSelect(struniqueid, strScrMnVal), "")
                ds.Tables(0).Rows(0)("BrId") = DsSel.Tables(0).Rows(0)("BrId")
                ds.Tables(0).Rows(0)("BrName") = DsSel.Tables(0).Rows(0)("BrName")
                ds.Tables(0).Rows(0)("BrType") = DsSel.Tables(0).Rows(0)("BrType")
                ds.Tables(0).Rows(0)("Category") = DsSel.Tables(0).Rows(0)("Category")
                ds.Tables(0).Rows(0)("Grade") = DsSel.Tables(0).Rows(0)("Grade")
                ds.Tables(0).Rows(0)("IsParent") = DsSel.Tables(0).Rows(0)("IsParent")
                ds.Tables(0).Rows(0)("HLevel") = DsSel.Tables(0).Rows(0)("HLevel")
                ds.Tables(0).Rows(0)("LowLevel") = DsSel.Tables(0).Rows(0)("LowLevel")
                ds.Tables(0).Rows(0)("BrRefCode") = DsSel.Tables(0).Rows(0)("BrRefCode")
                ds.Tables(0).Rows(0)("BrLimit") = DsSel.Tables(0).Rows(0)("BrLimit")
                ds.Tables(0).Rows(0)("BrLCy") = DsSel.Tables(0).Rows(0)("BrLCy")
                ds.Tables(0).Rows(0)("BrMICR") = DsSel.Tables(0).Rows(0)("BrMICR")
                ds.Tables(0).Rows(0)("StatutoryId") = DsSel.Tables(0).Rows(0)("StatutoryId")
                ds.Tables(0).Rows(0)("BrManager") = DsSel.Tables(0).Rows(0)("BrManager")
                ds.Tables(0).Rows(0)("Designation") = DsSel.Tables(0).Rows(0)("Designation")
                ds.Tables(0).Rows(0)("DtofBegin") = DsSel.Tables(0).Rows(0)("DtofBegin")
                ds.Tables(0).Rows(0)("AlterBrId") = DsSel.Tables(0).Rows(0)("AlterBrId")
                ds.Tables(0).Rows(0)("GLHeadId") = DsSel.Tables(0).Rows(0)("GLHeadId")

                dtAdd = New DataTable("SAM_tAddDetl")
                dsAddDtl = New DataSet
                dtAdd = ds.Tables("SAM_tAddDetl").Copy
                StrAddDtlFetch = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRAN", "")
                If StrAddDtlFetch(0) = "-1" Then
                    dsAddDtl = New DataSet
                    dsAddDtl = objTDll.FnXMLToDS(StrAddDtlFetch(1), "")
                    dtAdd.Rows(0)(0) = objTDll.FnXMLInAttrFrmt(dsAddDtl)
                End If
                ds.Tables.Remove("SAM_tAddDetl") 'REMOVING ADD DETL

                ' When the select returned tables, the reply is the selected data plus the merged
                ' address table; ds is sent only in the other case.
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dss.Tables.Add(dtAdd)

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                Return StrLclRet
            End If

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
#End Region

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML; the request is parsed only to build struniqueid,
    ''' ds is then replaced by the list dataset, and no connection is opened here.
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
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets evTASKNAME from the LowLevel column of table 0 row 0: "Y" gives LowLevelVisible,
    ''' anything else LowLevel. It returns the StrRet field holding "-1" and the repacked request;
    ''' with no declared return type the result is an Object.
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
    ''' Schema XML passed to every FuncGetXMLString call in this class and copied onto objdal and
    ''' objBL before their calls in NC, GC, A, M, N and V.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get

        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

#Region "Assign To DataSet"


    ''' <summary>
    ''' Adds a String column named ItmName to table 0 and writes ItmVal into row 0.
    ''' DataColumnCollection.Add throws if the column already exists, and an empty table 0 fails on
    ''' Rows(0); with no declared return type it returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Turns attribute-format address XML into one objadd request by stamping columns on row 0. For
    ''' NC or GC it asks FnChkApprv again: "0" stamps approval by Auto with APPROVE Y, otherwise an
    ''' empty approver with SENDTOEDIT Y, then CRTDBY and CRTDDT. MC stamps only LSTMODBY and
    ''' LSTMODDT; any mode other than MC also gets PURPOSE, ID and SUBID. Example: NC with "0" adds
    ''' 10 columns, MC adds 2. It reads the struniqueid and strScreen fields, so FnSetToDB must have
    ''' set them first.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim ds As DataSet
            ds = New DataSet
            Dim StrOunathorizeRet() As String
            Dim dt As DataTable
            dt = New DataTable
            Dim strOAddnlDetl As String
            StrOunathorizeRet = New String(2) {}
            ds = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrOunathorizeRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrOunathorizeRet(0) = "0" Then
                    FnAssignToDSAdd(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDSAdd(ds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDSAdd(ds, "APPROVE", "Y")
                    FnAssignToDSAdd(ds, "REJECT", "N")
                    FnAssignToDSAdd(ds, "SENDTOEDIT", "N")
                Else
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
            If Oprtn <> "MC" Then
                FnAssignToDSAdd(ds, "PURPOSE", Purp)
                FnAssignToDSAdd(ds, "ID", KeyFldID)
                FnAssignToDSAdd(ds, "SUBID", SubID)
            End If
            strOAddnlDetl = objTDll.FnXMLInAttrFrmt(ds)
            Return strOAddnlDetl

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same column-add-and-write as FnAssignToDS, with the same duplicate-column and empty-table
    ''' failures.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Caption XML read in mode M to name the BrId field in V002, and copied onto objBL in modes M
    ''' and N.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
End Class
End Namespace
