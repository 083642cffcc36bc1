Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace SAM.OM
Partial Public Class OM_MenuMaster

#Region " DECLARATION "

    '--- Attributes ---
    Public ScrXmlCaption As String
    ''' <summary>
    ''' Source of the connection string; every public entry method reads GetCnStr before opening a
    ''' connection through objtxn or its own DAComCon.
    ''' </summary>
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Validation layer; FnSetToDB and FnFetchFrmDB copy ScrXmlCaption and the schema into it right
    ''' before each validation call, so its settings match the current request.
    ''' </summary>
    Private objBL As New WELNONO.SAM.BL.CLsBL_MenuMaster
    ''' <summary>
    ''' Menu data access; its ScrXmlSchema is assigned before insert, update, reject and delete
    ''' calls so it reads the XML it receives with the same schema used here.
    ''' </summary>
    Private objdal As New WELNONO.SAM.DAL.ClsDAL_MenuMaster
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Converts between DataSet and XML (FnDSToXML, FnXMLToDS) and reads localized message text by
    ''' id and language through FNReadResource.
    ''' </summary>
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Reads (FnRtnEntColValue) and overwrites (FnChngEntColValues) named environment values such
    ''' as evUsrId inside the ColnEntVar collections.
    ''' </summary>
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Splits each incoming request XML into the environment collections and a DataSet, and
    ''' rebuilds the reply XML from those two plus the message text.
    ''' </summary>
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private passval As String
    ''' <summary>
    ''' Environment values of the current request, refilled by FuncGetXMLString at the start of most
    ''' public methods; FnDeleteFrmDB and FnRtnListItem parse into a local of the same name instead,
    ''' leaving this field as an earlier call set it.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Working copy of the screen data; the methods read and write only Tables(0).Rows(0), so the
    ''' incoming XML must carry at least one detail row or the indexing throws.
    ''' </summary>
    Private ds, dsreturn As DataSet
    Private mode As String
    ''' <summary>
    ''' Message text passed to the XML helpers and extended by FuncAppendMessage before each reply
    ''' is built.
    ''' </summary>
    Private strerrmsg As String
    Private _ScrXmlSchema As String
    Private ObjDalComm As New WELNONO.SAM.DAL.ClsCommon
    Private strconn As String
    ''' <summary>
    ''' Three-slot status array (indexes 0 to 2); this class uses slot 0 for the status code and
    ''' slot 1 for XML or message text.
    ''' </summary>
    Private StrRet(2) As String
    Private strScreen As String
    ''' <summary>
    ''' Result array reused across validation, DAL and queue calls within one request; each call
    ''' replaces it, so slot 0 reflects the latest call at the point it is tested.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Key built from menu id, user id and log time; objtxn tracks the connection and transaction
    ''' under it, and it is passed to every BL, DAL, draft and queue call of the request.
    ''' </summary>
    Private struniqueid As String
    ''' <summary>
    ''' Key of the record being worked on: MnuId in most paths, MnuName when saving a draft,
    ''' HDU_PK_ID when reading history.
    ''' </summary>
    Private strScrMnVal As String
    Private tranmode1 As Boolean
    ''' <summary>
    ''' Connection and transaction manager shared by FnInitPage, FnSetToDB, FnFetchFrmDB and
    ''' FnRtnListItem, each keyed by the request's unique id.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private strtxnflag As String
    Private strScrChangXML As String
    Private strPKID As String
    Private StrScrId As String
    ''' <summary>
    ''' Draft store, addressed by the HDU_PK_ID value carried in the screen row.
    ''' </summary>
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Queue of changes awaiting approval: decides whether approval is needed, and inserts,
    ''' fetches, updates, approves, rejects and deletes queued entries.
    ''' </summary>
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' dsby holds a copy of ds with audit columns added so ds keeps its original shape for the
    ''' reply; dssupd and ds1 hold the approved entry during approval.
    ''' </summary>
    Private dsby, ds1, dssupd As New DataSet
    Private strscreenxml As String
    Private strMsgID As String
    Private dsdraft, dss As New DataSet
    Private colparam As Collection
    Dim DsSel As New DataSet
    Dim strlang As String
    Dim dsnew As New DataSet

#End Region

#Region " KEY FIELD (COL 1,2,...) "
    ''' <summary>
    ''' Column holding the menu key; FnDeleteFrmDB reads it to address both the queue call and the
    ''' delete.
    ''' </summary>
    Private ReadOnly KeyField1 As String = "MnuId"
#End Region

#Region " FN INIT PAGE "

    ''' <summary>
    ''' Builds the first screen of the page: parses the request, stamps the caller's branch into the
    ''' row, opens a connection only to read the menu tree, and returns status "-1" with the rebuilt
    ''' XML. The connection is closed in Finally whether or not anything throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()
        ' Declared outside Try so the Finally block can close the connection under the same key.
        Dim buniqid As String
        Try
            Dim tmpds As New DataSet
            Dim StrUserid As String
            Dim strLogDt As String
            Dim strlogtime As String
            Dim strbranchid As String
            Dim strEntityid As String
            Dim strconn As String
            Dim Result(2) As String

            ' Same DataSetName that FnFetchFrmDB gives the stored rows it returns (dss).
            tmpds.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, tmpds, strerrmsg, _ScrXmlSchema)
            strEntityid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            StrUserid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlogtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strbranchid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Requires the parsed request to contain at least one row with a BrId column.
            tmpds.Tables(0).Rows(0).Item("BrId") = strbranchid
            ' Unlike the other methods, this key starts with evScrId rather than evMnuId; for
            ' example screen "S1", user "U7" and time "0930" give "S1U70930".
            buniqid = StrScrId & StrUserid & strlogtime
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(buniqid, strconn)
            ' Tree data is read under the key just opened; no transaction is begun, since this
            ' path only reads.
            tmpds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(buniqid)
            ' No validation runs here, so the status is "-1" whenever the method returns normally.
            Result(0) = "-1"
            Result(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, tmpds, strerrmsg)
            Return Result
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(buniqid)
        End Try
    End Function

#End Region

#Region " FN SET DB "

    ''' <summary>
    ''' Saves the screen according to evOprtnTag: NC/GC insert, MC modify, NF/GF save a draft, R
    ''' reject and A approve. One RepeatableRead transaction is opened under struniqueid before
    ''' dispatch, and each branch commits only when its final slot 0 is "-1", otherwise rolls back.
    ''' Any other tag falls out of the Try with no Return, so the function yields Nothing and
    ''' neither commit nor rollback is called before Finally closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            Dim strlogtime As String
            Dim strbranchid As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' The tree XML is blanked so it is not carried into validation, the DAL XML or queued
            ' snapshots; each branch refills it from the database before finishing.
            ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = " "
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlogtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Same formula as FnFetchFrmDB and FnDeleteFrmDB; FnInitPage uses evScrId instead of
            ' evMnuId.
            struniqueid = strScreen & strCrtdBy & strlogtime
            strbranchid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Taken from the request row; the insert paths replace it with the id the DAL returns.
            strScrMnVal = ds.Tables(0).Rows(0).Item("MnuId")
            strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Begun before the mode test so every branch, including the draft save, runs inside
            ' it.
            objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            passval = objTDll.FnDSToXML(ds)

            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlCaption = ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' Validation sees the current ds with the tree blanked; a "0" result carries
                ' message text in slot 1, which becomes the reply's message before the transaction
                ' is rolled back.
                StrLclRet = objBL.FnRecordValidation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    objtxn.FuncRollbackTransaction(struniqueid)
                    Return StrLclRet
                End If
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                ' A "0" result inserts straight into the menu table stamped as approved by "AUTO";
                ' any other result inserts and also queues a snapshot for approval.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                Dim tempds As New DataSet
                If StrLclRet(0) = "0" Then
                    ' Copied so the audit columns go only into the DAL XML; FnAssignToDS would
                    ' throw if ds already had these columns.
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsby, "LstApprvdBy", "AUTO")

                    Dim strislast As String = "Y"
                    ' The DAL returns the stored record as XML in slot 1; parsing it into a copy
                    ' of ds and copying MnuId back makes the reply show the id the insert used.
                    StrLclRet = objdal.FuncInsertMenu(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), strislast, allowoverride)
                    tempds = ds.Copy
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, tempds, strerrmsg, _ScrXmlSchema)
                    ds.Tables(0).Rows(0).Item("MnuId") = tempds.Tables(0).Rows(0).Item("MnuId")
                Else
                    Dim strislast As String

                    ' FnIsHistory supplies the history flag that the direct path fixes as "Y".
                    strislast = FnIsHistory(struniqueid, StrScrId, strScreen)
                    ' This path passes the original request XML, so the DAL receives the tree
                    ' value as sent, not the blanked ds.
                    StrLclRet = objdal.FuncInsertMenu(struniqueid, strXml, strislast, allowoverride)
                    tempds = ds.Copy
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, tempds, strerrmsg, _ScrXmlSchema)
                    ds.Tables(0).Rows(0).Item("MnuId") = tempds.Tables(0).Rows(0).Item("MnuId")

                    ' Snapshot taken after MnuId was replaced, so the queued copy and its key
                    ' strScrMnVal both use the stored id.
                    strScrChangXML = objTDll.FnDSToXML(ds)

                    strScrMnVal = ds.Tables(0).Rows(0).Item("MnuId")
                    ' The queue result goes to StrRet, so the commit test below still depends on
                    ' FuncInsertMenu's status in slot 0.
                    StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strbranchid, "", strCrtdBy, strCrtdDt, strScrChangXML)

                End If
                If mode = "GC" Then
                    ' Draft removal result is also stored in StrRet and does not affect commit or
                    ' rollback.
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                ' Tree read under the same key while the transaction is still open, before commit
                ' or rollback.
                ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)
                strscreenxml = objTDll.FnDSToXML(ds)

                ' Slot 0 "-1" appends message P006 and commits; anything else appends E001, sets
                ' "0" and rolls back.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "MC" Then
                objBL.ScrXmlCaption = ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Reads the property, which returns the same _ScrXmlSchema value the other
                ' branches assign directly.
                objdal.ScrXmlSchema = ScrXmlSchema
                StrLclRet = objBL.FnRecordValidation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then

                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(struniqueid)
                    Return StrLclRet
                End If

                strtxnflag = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)    'Checking In UnAuthorized table the Action type

                Dim intqueueno As String
                Dim inttempno As String
                ' "0" from FnChkApprv updates the row directly with LSTMODDT and LSTMODBY stamped;
                ' the update's own status then decides commit.
                If StrLclRet(0) = "0" Then
                    intqueueno = "Y"
                    inttempno = "N"
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                    ' Passes intqueueno "Y" with inttempno "N"; the approval path passes "N" and
                    ' "Y".
                    StrLclRet = objdal.FuncUpdateMenu(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), _
                                                    allowoverride, intqueueno, inttempno)

                Else
                    ' Snapshot of ds taken before any audit columns are added, for storing in the
                    ' queue.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Looks for a queue entry for this menu; "0" leads to updating the row and
                    ' inserting a new entry, anything else replaces the existing entry's snapshot.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strbranchid)
                    If StrRet(0) = "0" Then
                        intqueueno = "Y"
                        inttempno = "N"
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        ' Only the queue insert that follows assigns StrLclRet, so its status
                        ' alone decides commit on this path.
                        objdal.FuncUpdateMenu(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), _
                                                    allowoverride, intqueueno, inttempno)
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strbranchid, "", strCrtdBy, strCrtdDt, strscreenxml)
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strbranchid, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If
                ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)

                ' P001 on "-1" with commit; otherwise E001, status "0" and rollback.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "NF" Or mode = "GF" Then

                strscreenxml = objTDll.FnDSToXML(ds)
                strScrMnVal = ds.Tables(0).Rows(0).Item("MnuName")

                ' The draft store result alone decides the message (P005 or Err001) and the
                ' commit.
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strbranchid, "", strscreenxml, strCrtdBy, strCrtdDt)

                ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            Else
                ' Reject: FnReject's status decides message and commit; the DAL reject runs
                ' regardless of it, and its own result is not read.
                If mode = "R" Then
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strbranchid)
                    Dim intqueueno As String
                    Dim inttempno As String
                    intqueueno = "R"
                    inttempno = "N"
                    ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ""
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' Addressed by strScrMnVal, the MnuId taken from the request row.
                    objdal.FuncRejectMenu(struniqueid, strScrMnVal)
                    ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)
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
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "A" Then
                    Dim tempval As Integer
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strbranchid, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "1" Then
                        ' On "1", slot 1 holds XML whose first row has the queued screen XML in
                        ' column 0 and extra values in the remaining columns.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ' The queued snapshot replaces ds entirely, so the approved values come
                        ' from the queue, not from the request.
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                        ds = ds1.Copy
                        ' Copies columns 1 to Count-1 onto ds as new string columns; with three
                        ' columns, tempval runs 1 and 2. A name already in ds makes Columns.Add
                        ' throw, and the catch below rolls the approval back.
                        For tempval = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(tempval).ToString, _
                            dssupd.Tables(0).Rows(0).Item(tempval))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim intqueueno As String
                        Dim inttempno As String
                        intqueueno = "N"
                        inttempno = "Y"
                        ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ""
                        ' Passes "N" and "Y" where the modify path passes "Y" and "N".
                        StrLclRet = objdal.FuncUpdateMenu(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), _
                                                    allowoverride, intqueueno, inttempno)


                        ' Queue entry deleted in the same transaction; its result is not checked,
                        ' so it is undone only if the update's status leads to rollback.
                        objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strbranchid)
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "Err014"
                        End If

                    ElseIf StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        ' Codes "3", "4" and "5" get their own messages but keep their code in
                        ' slot 0, so the transaction rolls back below.
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "Prc008"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    Else
                        strMsgID = "Err014"
                    End If

                    ' Every outcome, including Err014, is appended with category PROCESS.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    ' Runs after the reply XML was built just above, so the refreshed tree reaches
                    ' ds but not StrLclRet(1).
                    ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet


                End If

            End If
        Catch ex As Exception
            ' Any exception rolls back under the request key before rethrowing; Finally then
            ' closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

#End Region

#Region " FN FETCH FROM DB. "

    ''' <summary>
    ''' Reads data for the screen according to evOprtnTag: M, N, G, U, H and V each build a reply,
    ''' while W, unknown tags, G with no draft rows and M validation codes other than "0" or "-1"
    ''' return Nothing. A connection is opened but no transaction begun; Finally closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Try
            Dim strOprCde As String
            Dim strlogtime As String
            Dim strbranchid As String
            Dim dsmodify As DataSet
            Dim dstrack As New DataSet
            colparam = New Collection
            Dim tempds As New DataSet
            Dim StrModStatus(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim rescolm As Integer
            strOprCde = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlogtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & strlogtime
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strbranchid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            objuna.FuncInitComp()
            strScrMnVal = ds.Tables(0).Rows(0).Item("MnuId")


            ' Modify fetch: validate with FnMenuValidation_Mod, then prefer a pending queued copy
            ' over the stored row.
            If strOprCde = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                StrLclRet = objBL.FnMenuValidation_Mod(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                If StrLclRet(0) = "-1" Then
                    Dim strtrackds, extractds As DataSet
                    strtrackds = New DataSet
                    ' "6" adds message P010 and leaves status "6"; another non-"0" code loads the
                    ' queued snapshot; "0" reads the stored row.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strbranchid)
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf Not StrLclRet(0) = "0" Then
                        dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ' Slot 1 wraps the queued screen XML in its first cell; the listed columns
                        ' are copied from it so the screen shows the pending values, while BrId is
                        ' set to the caller's branch.
                        strtrackds = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")
                        ds.Tables(0).Rows(0).Item("MnuId") = strtrackds.Tables(0).Rows(0).Item("MnuId")
                        ds.Tables(0).Rows(0).Item("MnuName") = strtrackds.Tables(0).Rows(0).Item("MnuName")
                        ds.Tables(0).Rows(0).Item("HLevel") = strtrackds.Tables(0).Rows(0).Item("HLevel")
                        ds.Tables(0).Rows(0).Item("MnuType") = strtrackds.Tables(0).Rows(0).Item("MnuType")
                        ds.Tables(0).Rows(0).Item("ScrId") = strtrackds.Tables(0).Rows(0).Item("ScrId")
                        ds.Tables(0).Rows(0).Item("New_AssignValueApplicable") = strtrackds.Tables(0).Rows(0).Item("New_AssignValueApplicable")
                        ds.Tables(0).Rows(0).Item("New_AssignValueAvailable") = strtrackds.Tables(0).Rows(0).Item("New_AssignValueAvailable")
                        ds.Tables(0).Rows(0).Item("ProgramName") = strtrackds.Tables(0).Rows(0).Item("ProgramName")
                        ds.Tables(0).Rows(0).Item("HelpPath") = strtrackds.Tables(0).Rows(0).Item("HelpPath")
                        ds.Tables(0).Rows(0).Item("MenuSlNo") = strtrackds.Tables(0).Rows(0).Item("MenuSlNo")
                        ds.Tables(0).Rows(0).Item("Acronym") = strtrackds.Tables(0).Rows(0).Item("Acronym")
                        ds.Tables(0).Rows(0).Item("BrId") = strbranchid
                        If strOprCde = "M" Then
                            StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                            If StrModStatus(0) = "-1" Then
                                extractds = New DataSet
                                extractds = objTDll.FnXMLToDS(StrModStatus(1), "")
                                ' Copies SendToEdit, LstModBy and LstModDt from the status record
                                ' into evRecModifiedStatus, evModifiedBy and evModifiedDate, only
                                ' when FuncGetMenuStatus returns "-1". The same block repeats in
                                ' the other fetch branches.
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", extractds.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", extractds.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", extractds.Tables(0).Rows(0).Item("LstModDt"))
                                extractds = Nothing
                            End If
                        End If
                        ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)
                        ' Fills record-status environment values for the reply; the "N","N" flags
                        ' are the same in every call here.
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")

                        ' Slot 0 still holds the queue fetch's code here, not "-1".
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    Else
                        strScrMnVal = ds.Tables(0).Rows(0).Item("MnuId")
                        ' The DAL returns XML for the stored menu; no tables means no stored row
                        ' was found.
                        DsSel = objTDll.FnXMLToDS(objdal.FuncSelectMenu(struniqueid, strScrMnVal), "")
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy
                            dss.DataSetName = "DETAIL"
                            ' Requires a first row whenever a table is returned. A menu whose
                            ' MnuType is "M" gets message V041 and status "0"; its text is read in
                            ' "en-US" rather than the caller's language.
                            If dss.Tables(0).Rows(0).Item("MnuType") = "M" Then
                                strMsgID = "V041"
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                                StrLclRet(0) = "0"
                            Else
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")
                                If strOprCde = "M" Then
                                    StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                                    If StrModStatus(0) = "-1" Then
                                        extractds = New DataSet
                                        extractds = objTDll.FnXMLToDS(StrModStatus(1), "")
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", extractds.Tables(0).Rows(0).Item("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", extractds.Tables(0).Rows(0).Item("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", extractds.Tables(0).Rows(0).Item("LstModDt"))
                                        extractds = Nothing
                                    End If
                                End If

                                ' Reply is built from the stored row dss, not from the request row
                                ' ds, so the screen shows the stored values.
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                                StrLclRet(0) = "-1"
                            End If
                        Else
                            ' Nothing stored: status "-1" and the request row is echoed back.
                            StrLclRet(0) = "-1"
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If
                    End If


                    Return StrLclRet

                Else
                    Return Nothing
                End If

            ElseIf strOprCde = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                StrLclRet = objBL.FnMenuValidation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    StrLclRet(0) = "-1"
                    ds.Tables(0).Rows(0).Item("TreeValue_TreeData") = ObjDalComm.FnGetXMlTreeData(struniqueid)
                    ''##### Getting the Level of the Document #####
                    dstrack = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("TreeValue_TreeValue"), "")
                    Dim strtracknumber() As String
                    ' The tree value's first row holds a "value" field of "#"-separated parts; the
                    ' first part becomes HLevel. For "12#Reports" HLevel is "12"; for "#Reports"
                    ' or an empty value the first part is empty and MnuId is used.
                    strtracknumber = Split(dstrack.Tables(0).Rows(0).Item("value"), "#")
                    If Len(strtracknumber(0)) > 0 Then
                        ds.Tables(0).Rows(0).Item("HLevel") = strtracknumber(0)
                    Else
                        ds.Tables(0).Rows(0).Item("HLevel") = ds.Tables(0).Rows(0).Item("MnuId")
                    End If
                    ' Passes the whole ds XML, not the request key, and stores the result in
                    ' New_AssignValueApplicable.
                    ds.Tables(0).Rows(0).Item("New_AssignValueApplicable") = objdal.FuncSelectMenuOperations(ds.GetXml)
                    ' Closed early; Finally calls FuncCloseConnection again with the same key.
                    objtxn.FuncCloseConnection(struniqueid)
                End If

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf strOprCde = "G" Then

                ' Draft fetch by HDU_PK_ID; the first cell of the result holds the saved screen
                ' XML.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then

                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' Restores HDU_PK_ID so a later GC save can delete this draft.
                    dsdraft.Tables(0).Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If


            ElseIf strOprCde = "U" Then
                '-------------------For fetching Un Auth Rectype-------
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                ' The queue entry is fetched by HDU_PK_ID; the first cell of its first row holds
                ' the queued screen XML, which becomes the reply, and slot 0 keeps FnGETUnAuth's
                ' status.
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                ' strScrMnVal here is the MnuId read at the start of the method.
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")


                '''''''''''''''''For fetching modify columns
                StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                If StrModStatus(0) = "-1" Then
                    dsmodify = New DataSet
                    dsmodify = objTDll.FnXMLToDS(StrModStatus(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsmodify.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsmodify.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsmodify.Tables(0).Rows(0).Item("LstModDt"))
                    dsmodify = Nothing
                End If

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet

            ElseIf strOprCde = "W" Then

            ElseIf strOprCde = "H" Then
                '*********For fetching History
                Dim extractds As DataSet
                ' History is looked up by HDU_PK_ID, and the same value is then passed as the key
                ' to the status and record-status calls.
                strScrMnVal = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
                DsSel = objTDll.FnXMLToDS(objdal.FuncSelectMenuHistory(struniqueid, strScrMnVal), "")
                ' Both outcomes return status "-1"; with no tables the request row is echoed.
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dss.DataSetName = "DETAIL"

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")

                    StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                    If StrModStatus(0) = "-1" Then
                        extractds = New DataSet
                        extractds = objTDll.FnXMLToDS(StrModStatus(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", extractds.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", extractds.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", extractds.Tables(0).Rows(0).Item("LstModDt"))
                        extractds = Nothing
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    StrLclRet(0) = "-1"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")
                    StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                    If StrModStatus(0) = "-1" Then
                        extractds = New DataSet
                        extractds = objTDll.FnXMLToDS(StrModStatus(1), "")

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", extractds.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", extractds.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", extractds.Tables(0).Rows(0).Item("LstModDt"))
                        extractds = Nothing
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                Return StrLclRet

            ElseIf strOprCde = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                strScrMnVal = ds.Tables(0).Rows(0).Item("MnuId")
                ' Validation receives the original request XML rather than the rebuilt one; a "0"
                ' result returns its message with status "0".
                StrLclRet = objBL.FuncApprovedMenuId(struniqueid, strXml)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Else

                    ' Same stored-row read as the modify fetch, without the MnuType check.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncSelectMenu(struniqueid, strScrMnVal), "")
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        dss.DataSetName = "DETAIL"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")

                        StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                        If StrModStatus(0) = "-1" Then
                            Dim extractds As DataSet
                            extractds = New DataSet
                            extractds = objTDll.FnXMLToDS(StrModStatus(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", extractds.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", extractds.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", extractds.Tables(0).Rows(0).Item("LstModDt"))
                            extractds = Nothing
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprCde, strbranchid, "N", "N")
                        StrModStatus = objdal.FuncGetMenuStatus(struniqueid, strScrMnVal)
                        If StrModStatus(0) = "-1" Then
                            Dim extractds As DataSet
                            extractds = New DataSet
                            extractds = objTDll.FnXMLToDS(StrModStatus(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", extractds.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", extractds.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", extractds.Tables(0).Rows(0).Item("LstModDt"))
                            extractds = Nothing
                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
                Return StrLclRet

            End If
        Catch ex As Exception
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

#End Region

#Region " FN DELETE FROM DB. "

    ''' <summary>
    ''' Deletes a menu: FnDelUnAuthRecs runs first, and only its "-1" result leads to the DAL delete
    ''' and message P002; otherwise its slot 1 text becomes the message. Both outcomes commit.
    ''' Locals shadow ColnEntVar, struniqueid and other fields of the same name, while the ds,
    ''' strerrmsg, StrScrId and strlang fields are still overwritten.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim strBnkEntityid As String
        Dim tempds As DataSet
        Dim ColnEntVar() As Collection
        Dim strOprCde As String
        Dim struniqueid As String
        Dim strbranchid As String
        Dim strScreen As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim strlogtime As String
        Dim strconn As String
        ' Own connection manager and queue object, so this method does not use objtxn or the field
        ' objuna.
        Dim objTDALComm As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objDAL_WELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        tempds = New DataSet
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Try
            Dim StrRet(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strOprCde = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")


            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strbranchid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strlogtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            struniqueid = strScreen & strCrtdBy & strlogtime
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' ToString turns a DBNull key into an empty string; the delete below passes the raw
            ' column value instead.
            strBnkEntityid = ds.Tables(0).Rows(0).Item(KeyField1).ToString()
            objTDALComm.FuncCreateConnection(struniqueid, strconn)
            objTDALComm.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

            objdal.ScrXmlSchema = ScrXmlSchema
            StrRet = objuna.FnDelUnAuthRecs(struniqueid, strScreen, strBnkEntityid, strbranchid)
            If StrRet(0) = "-1" Then                 'Record Not Used


                objdal.FnDelete(struniqueid, ds.Tables(0).Rows(0).Item(KeyField1)) 'Deleting The Record
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

            Else
                StrRet(0) = "0"
                strerrmsg = StrRet(1)
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            End If
            ' Commits whether or not the delete ran, so any changes FnDelUnAuthRecs made are kept
            ' either way.
            objTDALComm.FuncCommitTransaction(struniqueid)
            Return StrRet
        Catch ex As Exception
            objTDALComm.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objTDALComm.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

#Region " FN RTN LIST ITEM. "

    ''' <summary>
    ''' Returns list items for strPurpose as XML; the field ds is replaced by the list, so it no
    ''' longer holds a screen row afterwards.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim struniqueid As String
        Dim ColnEntVar() As Collection
        Try
            Dim strlogtime As String
            Dim strbranchid As String
            Dim strScreen As String
            Dim strCrtdBy As String
            Dim strCrtdDt As String
            Dim strOprCde As String
            Dim objTDALComm As New TTDataAccess.FRW.TTDataAccess.DAComCon
            Dim objDAL_WELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
            Dim strconn As String
            Dim strarr(2) As String
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strOprCde = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strlogtime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strScreen & strCrtdBy & strlogtime
            ds = New DataSet
            objDAL_WELNONO.FuncInitComp()
            ' Connection opened on the shared objtxn while the list is read through a local
            ' clsWELNONO; no transaction is begun.
            objtxn.FuncCreateConnection(struniqueid, strconn)
            ds = objDAL_WELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)


            Return objTDll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

#Region "  fn replication function  ***********"

    ''' <summary>
    ''' Sets evTASKNAME from the row's IsParent flag and echoes the request back with status "-1";
    ''' ctrlname and Eventname are not read, and no database call is made.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String) As Object
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        ' StrRet is a field, so the returned array is the same object later methods write into.
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

#End Region

#Region " PROPERTY "

    ''' <summary>
    ''' Schema used to parse every request and handed to the BL and DAL; it needs to be set before
    ''' the public methods are called.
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
    ''' Adds ItmName as a new string column of the first table and writes ItmVal into the first row.
    ''' It throws if the column already exists, if the table has no rows, or if ItmVal is Nothing;
    ''' the catch only rethrows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region
End Class
End Namespace
