' Handles the server side of a user administration screen. Each public method parses the screen's
' XML message with FuncGetXMLString into the entity collection and a DataSet, and most return an
' array whose index 0 is a status ("-1" success, "0" validation or processing failure, other codes
' during approval) and whose index 1 is the rebuilt screen XML. FnSetToDB routes saves, drafts,
' rejects and approvals by the operation tag, FnFetchFrmDB loads data for each screen view, and
' FnDeleteFrmDB removes a user. Database calls share one connection and transaction named by a
' unique id built from menu id, user id and request time. Working values live in class fields, so
' overlapping calls on one instance would overwrite each other's state.
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage

Imports System.Data.SqlClient
Imports System.DateTime
Imports System.Xml

Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL

Namespace SAM.OM
    Partial Public Class OM_UserAdmin

#Region " Global Variables "

        Private ReadOnly ServerName = "WinNT://" & System.Environment.MachineName & ",computer"
        ''' <summary>
        ''' The class holds two separate ClsCommon instances: this one serves the modify and verify
        ''' role lists in FnFetchFrmDB, and ObjComm serves the new-user role list.
        ''' </summary>
        Dim ObjDALComm As New ClsCommon
        Dim objGarranixConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New clsBL_UserAdministration
        Dim objdal As New clsDAL_UserAdministration
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objTDll As New StrManip
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        Dim objSys As New StrManip
        Dim passval As String
        ''' <summary>
        ''' Entity variables of the current message. Each public method refills them through
        ''' FuncGetXMLString, reads them with FnRtnEntColValue and embeds them again through
        ''' FuncSetXMLString, so a change made with FnChngEntColValues shows up in the reply.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' Screen data of the current request. Every method reads the form fields from the first
        ''' row of its first table, for example UsrID and HDU_PK_ID.
        ''' </summary>
        Dim ds As DataSet
        Dim dsreturn As DataSet
        Dim mode As String
        Dim Dsparam As New DataSet
        Dim Returnval As String

        Dim strFetch As String
        Dim strerrmsg As String
        Dim _ScrXmlSchema As String
        Dim strconn As String
        ''' <summary>
        ''' Column of the screen row that holds the user key; FnDeleteFrmDB reads the user id
        ''' through it.
        ''' </summary>
        Private ReadOnly KeyField1 As String = "UsrID"
        ''' <summary>
        ''' Secondary result array. "(2)" is an upper bound, so it has indexes 0 to 2, and only 0
        ''' and 1 are used. FnSetToDB stores results here that must not decide a commit.
        ''' </summary>
        Dim StrRet(2) As String
        Dim strScreen As String
        Dim strscrId As String
        ''' <summary>
        ''' Main result array of FnSetToDB and FnFetchFrmDB, with index 0 as status and index 1 as
        ''' reply XML. Lower-layer calls often replace it with the array they return, so its
        ''' contents after a call are whatever that call produced.
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        ''' <summary>
        ''' Name of the connection and transaction inside DAComCon, made by concatenation: menu
        ''' "M1", user "U7" and time "T9" give "M1U7T9". Every data call made during one request
        ''' receives this value.
        ''' </summary>
        Dim struniqueid As String
        ''' <summary>
        ''' Key of the record on screen, normally the user id. The pending-record, draft and status
        ''' calls receive it, and the history fetch replaces it with HDU_PK_ID.
        ''' </summary>
        Dim strScrMnVal As String
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        ''' <summary>
        ''' Connection and transaction manager used by FnSetToDB and FnFetchFrmDB. Every call on it
        ''' names the transaction by struniqueid, so create, begin, commit, rollback and close must
        ''' all receive the same id.
        ''' </summary>
        Dim objtxn As New DAComCon
        Dim strtxnflag As String
        Dim strScrChangXML As String
        Dim strPKID As String
        ''' <summary>
        ''' Draft store used by the NF/GF save, the G fetch and the draft removal that follows a GC
        ''' save.
        ''' </summary>
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Pending-record component. FnSetToDB and FnFetchFrmDB call its FnChkApprv,
        ''' FnInsertUnAuth, FnFetchFrmUnAuth, FnUpdateUnAuth, FnApprove, FnReject, FnDeleteUnAuth
        ''' and FnGETUnAuth.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim dsby As New DataSet
        Dim ds1 As New DataSet
        Dim dssupd As New DataSet
        ''' <summary>
        ''' Screen XML saved before a pending-copy or draft write, so the stored copy matches ds as
        ''' it was received.
        ''' </summary>
        Dim strscreenxml As String
        ''' <summary>
        ''' Message code chosen by the approval branch of FnSetToDB; it is then read from resources
        ''' in the user's language.
        ''' </summary>
        Dim strMsgID As String
        Dim dsdraft As New DataSet
        Dim dss As New DataSet
        Dim dssnew As New DataSet
        Dim colparam As Collection
        Dim DsSel As New DataSet
        Dim strlang As String
        Dim dsnew As New DataSet
        Dim dt As New DataTable
        Dim objadd As New DAL_Address
        Dim ObjComm As New ClsCommon
        Dim ObjADS As New WELNONOFRW.FRW.TTDirectoryServices.TTDirectoryServicesComponent
        Private _ScrXmlCaption As String

#End Region

#Region "Property "

        ''' <summary>
        ''' Caption XML copied into objBL before each validation call.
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
        ''' Schema XML passed to every FuncGetXMLString call and copied into objBL and objdal before
        ''' they run.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property


#End Region


#Region "Public Functions/Procedures"

#Region "FnInitPage - To get Initial Entities"
        ''' <summary>
        ''' Builds the first screen state. It parses the message, copies the entity value evBrId
        ''' into KeyFields of the first row and returns "-1" with the rebuilt XML. The parsed data
        ''' must contain a first table with at least one row and a KeyFields column; otherwise the
        ''' DataTable access throws and the exception goes to the caller.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String) As String()

            Try
                Dim STRkey As String
                Dim DSInit As New DataSet
                ' The name is set on the empty DataSet before FuncGetXMLString fills it.
                DSInit.DataSetName = "DETAIL"
                ' Upper bound 2 gives three slots; only 0 and 1 are filled.
                Dim ret(2) As String

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DSInit, strerrmsg, ScrXmlSchema)

                STRkey = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                DSInit.Tables(0).Rows(0).Item("KeyFields") = STRkey

                ret(0) = "-1"
                ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSInit, strerrmsg)
                Return ret
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "FnSetToDB - Called to do CRUD operations"
        ''' <summary>
        ''' Performs the write selected by evOprtnTag: NC/GC insert a user, MC modifies one, NF/GF
        ''' save a draft, R rejects and A approves a pending change. Each branch opens a connection
        ''' keyed by struniqueid and commits only when StrLclRet(0) is "-1"; otherwise it rolls
        ''' back. The Finally block closes the connection on every exit. allowoverride is handed
        ''' unchanged to the data layer's insert and update. A tag matching no branch falls through
        ''' and the function returns Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

            Try
                Dim STRkey As String()
                Dim function_retcode As String
                Dim DateNow As String
                Dim STRBRID As String
                Dim strUsrId As String
                Dim strUsrName As String


                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                STRBRID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                DateNow = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strconn = objGarranixConfig.GetCnStr
                ' The first row must hold HDU_PK_ID and UsrID; if either is missing, the DataTable
                ' throws and the Catch below rethrows it.
                strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
                ' Same composition as described on the field: the menu id, the user id and the
                ' request time are concatenated with no separator.
                struniqueid = strScreen & strCrtdBy & DateNow
                strScrMnVal = ds.Tables(0).Rows(0).Item("UsrID")

                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                passval = objTDll.FnDSToXML(ds)
                ' objDAL and objdal name the same field, because Visual Basic identifiers ignore
                ' case.
                objDAL.ScrXmlSchema = ScrXmlSchema
                ' NC and GC share this path; GC additionally deletes the draft identified by
                ' HDU_PK_ID after the insert.
                If mode = "NC" Or mode = "GC" Then
                    strconn = objGarranixConfig.GetCnStr
                    ' The connection is created before validation because VerifyNewUser and
                    ' VerifyFields receive struniqueid. An early return below still passes through
                    ' Finally, which closes it.
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' VerifyNewUser runs before VerifyFields. A "0" from either returns at once
                    ' with that text as the message in the reply XML, before any transaction is
                    ' begun or any row is written.
                    STRkey = objBL.VerifyNewUser(strXml, struniqueid)
                    If STRkey(0) = "0" Then
                        strerrmsg = STRkey(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    STRkey = objBL.VerifyFields(strXml, struniqueid)

                    If STRkey(0) = "0" Then
                        strerrmsg = STRkey(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    strtxnflag = "Y" 'added for checking unauth rec
                    ' The result of FnChkApprv selects the insert path. With "0" the user is
                    ' inserted already approved; with any other result it is inserted and a
                    ' pending copy is stored for approval.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                    If StrLclRet(0) = "0" Then

                        ' The audit columns are added to a copy so that ds keeps its original
                        ' columns for the reply XML. With a login date of D, the inserted row
                        ' carries LstApprvdDt D and LstApprvdBy "AUTO".
                        dsby = ds.Copy
                        Me.FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                        Me.FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                        ' FnIsHistory runs before the transaction begins; its result goes to
                        ' FuncUserInsert as function_retcode.
                        function_retcode = FnIsHistory(struniqueid, strscrId, strScreen)
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        StrLclRet = objdal.FuncUserInsert(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), function_retcode, allowoverride)
                        strUsrId = ds.Tables(0).Rows(0).Item("UsrId")
                        strUsrName = ds.Tables(0).Rows(0).Item("UsrName")
                        ' From here on the record key is the UsrId read back from the row.
                        strScrMnVal = strUsrId

                    Else

                        ' On the pending path ds is inserted without approval columns. The screen
                        ' XML then goes to FnInsertUnAuth under the user id and branch.
                        function_retcode = FnIsHistory(struniqueid, strscrId, strScreen)
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        StrLclRet = objDAL.FuncUserInsert(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), function_retcode, allowoverride)
                        strUsrId = ds.Tables(0).Rows(0).Item("UsrId")
                        strUsrName = ds.Tables(0).Rows(0).Item("UsrName")
                        strScrMnVal = strUsrId

                        strScrChangXML = objTDll.FnDSToXML(ds)
                        ' The result lands in StrRet, not StrLclRet, so the commit below depends
                        ' only on the FuncUserInsert result.
                        StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, STRBRID, "", strCrtdBy, strCrtdDt, strScrChangXML)

                    End If

                    If mode = "GC" Then

                        ' The draft delete also writes StrRet, so its outcome does not affect the
                        ' commit.
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)

                    End If
                    ' On failure StrLclRet goes back as FuncUserInsert returned it, so index 1 is
                    ' not the rebuilt screen XML in that case.
                    If StrLclRet(0) = "-1" Then 'if true commit the transaction
                        objtxn.FuncCommitTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                    Else 'if false rollback
                        'rollback transaction is called here
                        objtxn.FuncRollbackTransaction(struniqueid)
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet
                    End If
                    ' After a commit the caller receives "-1".
                    ' Element 1 holds what FuncUserInsert returned.
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                ElseIf mode = "MC" Then

                    strconn = objGarranixConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.VerifyFields(strXml, struniqueid)
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ' A validation failure is reported with "0". The error text travels in
                        ' the screen XML of element 1.
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y" 'added for checking unauth rec ,
                    ' With "0" from FnChkApprv, the user row is updated directly with Approve and
                    ' Reject both "N" and the LSTMODDT/LSTMODBY columns set to the login date and
                    ' user. Any other result leads to the pending-copy handling below.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                    If StrLclRet(0) = "0" Then


                        Dim Approve As String = "N"
                        Dim Reject As String = "N"
                        dsby = ds.Copy

                        Me.FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        Me.FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, Approve, Reject)

                    Else

                        ' The screen XML is captured from ds before the audit columns are added to
                        ' the copy, so the pending copy holds only the screen fields.
                        strscreenxml = objTDll.FnDSToXML(ds)
                        Dim Reject As String = "Y"
                        Dim Approve As String = "Y"

                        ' When this returns "0", the user row is updated with Approve and Reject
                        ' "Y" and a new pending copy is inserted. Any other result replaces the
                        ' existing pending copy's XML through FnUpdateUnAuth and leaves the user
                        ' row untouched.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, STRBRID)


                        'update un auth rec, update blob
                        If StrRet(0) = "0" Then
                            dsby = ds.Copy

                            Me.FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            Me.FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                            StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, Approve, Reject)
                            ' The pending copy is inserted only when the update succeeded, so a
                            ' failed update leads to the rollback below.
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, STRBRID, "", strCrtdBy, strCrtdDt, strscreenxml)
                            End If

                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, STRBRID, "", strscreenxml, strCrtdBy, strCrtdDt)
                        End If

                    End If

                    ' The outcome is put into the message list: P001 on success, E001 otherwise.
                    ' The text is read from resources in strlang, and FuncSetXMLString places the
                    ' list into the reply XML that ends up in index 1.
                    If StrLclRet(0) = "-1" Then 'if true commit the transaction 
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    ' Commit or rollback follows the same status as the message. The connection
                    ' stays open until Finally closes it.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        'rollback transaction is called here
                        objtxn.FuncRollbackTransaction(struniqueid)

                    End If

                    Return StrLclRet

                ElseIf mode = "NF" Or mode = "GF" Then

                    ' NF and GF store the screen as a draft. No validation runs, and the draft is
                    ' keyed by menu id, record key and branch.
                    strconn = objGarranixConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y" 'added
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, STRBRID, "", strscreenxml, strCrtdBy, strCrtdDt)

                    ' P005 is added on success and Err001 on failure; only "-1" commits.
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
                        'rollback transaction is called here
                        objtxn.FuncRollbackTransaction(struniqueid)


                    End If

                    Return StrLclRet

                ElseIf mode = "R" Then ' if reject

                    ' R rejects a pending change. If FnReject fails, that result alone drives the
                    ' E001 message and the rollback.
                    strconn = objGarranixConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y" 'added
                    ' The update below runs only when this succeeds with "-1". Otherwise this
                    ' result decides the rollback.
                    StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, STRBRID)

                    Dim Reject As String = "R"
                    Dim Approve As String = "N"

                    If StrLclRet(0) = "-1" Then
                        ' The update receives "R" then "N" in the two positions where the MC
                        ' branch passes its Approve then Reject values.
                        StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, Reject, Approve)
                    End If

                    If StrLclRet(0) = "-1" Then 'if true commit the transaction 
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
                        'rollback transaction is called here
                        objtxn.FuncRollbackTransaction(struniqueid)

                    End If

                    Return StrLclRet
                ElseIf mode = "A" Then
                    ' A approves a pending change. FnApprove's code selects the message: "1"
                    ' applies the stored change, "2" counts as success, and "3", "4" and "5"
                    ' select P007, Prc008 and P008 and roll back.
                    strconn = objGarranixConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y" 'added
                    StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, STRBRID, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "1" Then

                        ' For code "1", index 1 is XML whose first row holds the stored screen XML
                        ' in column 0 and further values in the other columns. The screen XML is
                        ' parsed a second time to rebuild the record.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objTDll.FnXMLToDS((dssupd.Tables(0).Rows(0).Item(0)), "")
                        ds = ds1.Copy

                        Dim m As Integer

                        ' Columns 1 and up are added to ds as new string columns. A name that ds
                        ' already has makes Columns.Add throw, which reaches the Catch and rolls
                        ' back.
                        For m = 1 To dssupd.Tables(0).Columns.Count - 1
                            Me.FnAssignToDS(ds, dssupd.Tables(0).Columns(m).ToString(), dssupd.Tables(0).Rows(0).Item(m))
                        Next


                        Dim Approve As String = "N"
                        Dim Reject As String = "Y"

                        ' After approval the row is updated with Approve "N" and Reject "Y"; the
                        ' pending copy is then deleted whatever the update returned.
                        StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, Approve, Reject)
                        objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, STRBRID)
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"

                        Else
                            strMsgID = "Err014"


                        End If
                    ElseIf StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        ' Code "2" is rewritten to "-1" so that it commits, and it reports the
                        ' same P003 message as a successful apply.
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "Prc008"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If

                    ' As in the other branches, this message text is read with strlang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        'rollback transaction is called here
                        objtxn.FuncRollbackTransaction(struniqueid)


                    End If

                    ' For code "1" the reply is built from the applied pending data, because ds
                    ' was replaced with it above.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Return StrLclRet
                End If
            Catch ex As Exception

                'Call rollback transaction
                objtxn.FuncRollbackTransaction(struniqueid)
                ' Any exception rolls back the transaction named by struniqueid and is rethrown;
                ' Finally then closes the connection.
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
#End Region

#Region "FnFetchFrmDB - To Fetch from DB"

        ''' <summary>
        ''' Loads data for the screen by evOprtnTag: M modify, N new, G draft, U pending record, H
        ''' history and V verification. A connection keyed by struniqueid is opened for the lookups
        ''' without a transaction, and Finally closes it. Each branch returns the status in index 0
        ''' and the reply XML in index 1; an unmatched tag returns Nothing.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String) As String()

            Try
                Dim DateNow As String

                colparam = New Collection
                ' STRkey has four slots and Stat three, because the numbers are upper bounds.
                Dim STRkey(3), Stat(2) As String
                Dim strOperation As String
                Dim sparecol As String

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
                strOperation = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
                strconn = objGarranixConfig.GetCnStr
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                DateNow = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                sparecol = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                struniqueid = strScreen & strCrtdBy & DateNow
                ' The connection is opened before branching so that validation and lookups can use
                ' it; some branches close it early as well.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                objuna.FuncInitComp()


                strScrMnVal = ds.Tables(0).Rows(0).Item("UsrID")
                ' Modify first checks that the user exists. It then prefers a pending copy over
                ' the stored row, so the screen shows changes still awaiting approval.
                If strOperation = "M" Then 'if modify
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    STRkey = objBL.VerifyExistingUser(strXml, struniqueid)
                    If STRkey(0) = "0" Then
                        strerrmsg = STRkey(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    If STRkey(0) = "0" Then
                        strerrmsg = STRkey(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    Dim returns As New DataSet
                    'checks whether any unauth values are present
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, sparecol)
                    ' When the status lookup succeeds, SendToEdit, LstModBy and LstModDt from its
                    ' first row are copied into the entity variables evRecModifiedStatus,
                    ' evModifiedBy and evModifiedDate, which travel in the reply.
                    Stat = objDAl.FuncGetUserStatus(struniqueid, strScrMnVal)
                    If Stat(0) = "-1" Then
                        Dim dsstat As New DataSet
                        dsstat = objTDll.FnXMLToDS(Stat(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                        dsstat = Nothing
                    End If
                    ' With code "6" the incoming screen data is returned unchanged with message
                    ' P010. Any other non-"0" code fills the form from the pending copy, and "0"
                    ' loads the stored user.
                    If StrLclRet(0) = "6" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf StrLclRet(0) <> "0" Then

                        'Returns the values of the variable queried in ds from the Unauth xml message
                        dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ' The pending copy is nested: the first cell of the outer result is itself
                        ' XML, so it is parsed twice. Only the listed columns are copied, and
                        ' KeyFields is set to the branch id.
                        returns = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")
                        ds.Tables(0).Rows(0).Item("UsrID") = returns.Tables(0).Rows(0).Item("UsrID")
                        ds.Tables(0).Rows(0).Item("UsrName") = returns.Tables(0).Rows(0).Item("UsrName")
                        ds.Tables(0).Rows(0).Item("BrId") = returns.Tables(0).Rows(0).Item("BrId")
                        ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = returns.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable")
                        ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = returns.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable")
                        ds.Tables(0).Rows(0).Item("DefaultRoleId") = returns.Tables(0).Rows(0).Item("DefaultRoleId")
                        ds.Tables(0).Rows(0).Item("Lang") = returns.Tables(0).Rows(0).Item("Lang")
                        ds.Tables(0).Rows(0).Item("Blocked") = returns.Tables(0).Rows(0).Item("Blocked")
                        ds.Tables(0).Rows(0).Item("EmpId") = returns.Tables(0).Rows(0).Item("EmpId")
                        ds.Tables(0).Rows(0).Item("DEmpId") = returns.Tables(0).Rows(0).Item("DEmpId")
                        ds.Tables(0).Rows(0).Item("KeyFields") = sparecol
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else

                        ' FuncUserSelect returns XML, which is parsed here. The role lists are
                        ' then filled separately: applicable from FuncUserOthersGroups and
                        ' available from FuncUserGroups, both for this user.
                        DsSel = objTdll.FnXMLToDS(objdal.FuncUserSelect(struniqueid, strScrMnVal), "")
                        'Checks if data is present
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy
                            dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                            dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
                            ' The row read from the database gets empty DPrdTopLvl, DPrdGLHeadID
                            ' and HDU_PK_ID columns and a KeyFields column, so its shape matches
                            ' the screen schema. Each is added with Columns.Add and must not
                            ' already exist.
                            Me.FnAssignToDS(dss, "DPrdTopLvl", "")
                            Me.FnAssignToDS(dss, "DPrdGLHeadID", "")
                            Me.FnAssignToDS(dss, "HDU_PK_ID", "")
                            dss.DataSetName = "DETAIL"
                            dss.Tables(0).Columns.Add("KeyFields")
                            dss.Tables(0).Rows(0).Item("KeyFields") = sparecol
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                            StrLclRet(0) = "-1"
                        Else
                            StrLclRet(0) = "-1"
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If

                    End If
                    Return StrLclRet
                ElseIf strOperation = "N" Then 'if new
                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    STRkey = objBL.VerifyNewUser(strXml, struniqueid)
                    If STRkey(0) = "0" Then
                        strerrmsg = STRkey(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    StrLclRet(0) = "-1"
                    ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjComm.FuncUserGroups(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf strOperation = "G" Then 'if workflow

                    ' The draft is read by HDU_PK_ID, and its first cell holds the saved screen
                    ' XML.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ' When the draft table has no rows, the screen data is returned with status "0".
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        ' Values are copied by position, so the draft row must have at least as
                        ' many columns as ds, in the same order. HDU_PK_ID is restored afterwards
                        ' because the copy overwrites it.
                        For i As Integer = 0 To (ds.Tables(0).Columns.Count - 1)
                            ds.Tables(0).Rows(0).Item(i) = dsdraft.Tables(0).Rows(0).Item(i)
                        Next
                        ds.Tables(0).Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf strOperation = "U" Then

                    ' The pending record is read by HDU_PK_ID, and its inner XML becomes the reply
                    ' data as it stands, without merging into ds.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                    ' The integer -1 is converted to the string "-1" when it is stored in the
                    ' String array.
                    StrLclRet(0) = -1
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                    Return StrLclRet
                ElseIf strOperation = "H" Then 'fetching history
                    ' History is keyed by HDU_PK_ID, so the record key changes to it. The status
                    ' entities are then built for that id and not for the user id.
                    strScrMnVal = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
                    DsSel = objTdll.FnXMLToDS(objdal.FuncUserSelectFrmHistory(struniqueid, strScrMnVal), "")

                    'Checks if data is present
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        ' This branch takes the role lists from the data-access object, while M
                        ' and V take them from ObjDALComm.
                        dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = objDAL.FuncUserOthersGroups(struniqueid, strScrMnVal)
                        dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = objDAL.FuncUserGroups(struniqueid, strScrMnVal)
                        Me.FnAssignToDS(dss, "DPrdTopLvl", "")
                        Me.FnAssignToDS(dss, "DPrdGLHeadID", "")
                        Me.FnAssignToDS(dss, "HDU_PK_ID", "")
                        dss.DataSetName = "DETAIL"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                        StrLclRet(0) = "-1"
                        ' Returning here still runs Finally, so the connection is closed a second
                        ' time.
                        objtxn.FuncCloseConnection(struniqueid)
                        Return StrLclRet
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf strOperation = "V" Then '*for verification


                    objBL.ScrXmlSchema = ScrXmlSchema
                    objBL.ScrXmlCaption = ScrXmlCaption
                    STRkey = objBL.VerifyExistingApprovedUser(strXml, struniqueid)
                    If STRkey(0) = "0" Then
                        strerrmsg = STRkey(1)
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    DsSel = objTdll.FnXMLToDS(objdal.FuncUserSelect(struniqueid, strScrMnVal), "")
                    'Checks if data is present
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                        dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
                        Me.FnAssignToDS(dss, "DPrdTopLvl", "")
                        Me.FnAssignToDS(dss, "DPrdGLHeadID", "")
                        Me.FnAssignToDS(dss, "HDU_PK_ID", "")
                        dss.DataSetName = "DETAIL"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "-1"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOperation, sparecol, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                    Return StrLclRet

                End If
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function

#End Region

#Region "FnDeleteFrmDB - Deletes the selected record if it is deletable"

        ''' <summary>
        ''' Deletes a user together with its pending records. Its connection, transaction, entity
        ''' collection and pending-record component are local, so the class fields objtxn and
        ''' ColnEntVar are not touched; ds, strerrmsg, strscrId and strlang are still shared fields.
        ''' Both deletes run in one ReadCommitted transaction that commits only when both return
        ''' "-1".
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
            Dim LclColnEntVar() As Collection
            Dim strOperation As String
            Dim sparecol As String

            Dim strconn As String
            Dim strScreen As String
            Dim strCrtdBy As String
            Dim strCrtdDt As String
            Dim strUserID As String
            Dim DateNow As String
            Dim strUniqueID As String
            Dim TtTran As New DAComCon
            Dim ObjDALBase As New DAL_WELNONO.clsWELNONO
            Dim Dsparam As New DataSet
            ' This local shadows the field of the same name for the rest of the method.
            Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

            Try

                Dim ret(2) As String
                objXMLMsg.FuncGetXMLString(strXml, LclColnEntVar, ds, strerrmsg, ScrXmlSchema)

                strOperation = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evOprtnTag")
                strconn = objGarranixConfig.GetCnStr
                strScreen = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evLogDt")
                sparecol = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evBrId")
                DateNow = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evDateTime")
                strscrId = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evScrId")
                strUniqueID = strScreen & strCrtdBy & DateNow
                strlang = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evUsrBrwLang")
                ' The user id is read through KeyField1, that is, from the UsrID column of the
                ' first row.
                strUserID = ds.Tables(0).Rows(0).Item(Me.KeyField1)

                TtTran.FuncCreateConnection(strUniqueID, strconn)

                TtTran.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)

                objDAL.ScrXmlSchema = ScrXmlSchema

                ' Pending records go first. If that fails, the status becomes "0", its returned
                ' text becomes the message, and the user row is not deleted.
                ret = objuna.FnDelUnAuthRecs(strUniqueID, strScreen, strUserID, sparecol)
                If ret(0) = "-1" Then

                    ' If the user delete succeeds, P002 is appended. If it fails, its status is
                    ' kept and index 1 is replaced with the reply XML without an added message.
                    ret = objDAL.FnDeleteUser(strUniqueID, strUserID)


                    If ret(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    End If
                    ret(1) = objXMLMsg.FuncSetXMLString(LclColnEntVar, ds, strerrmsg)

                Else
                    ret(0) = "0"
                    strerrmsg = ret(1)
                    ret(1) = objXMLMsg.FuncSetXMLString(LclColnEntVar, ds, strerrmsg)
                End If

                If ret(0) = "-1" Then
                    TtTran.FuncCommitTransaction(strUniqueID)
                Else
                    TtTran.FuncRollbackTransaction(strUniqueID)
                End If

                Return ret
            Catch ex As Exception
                ' The rollback uses the local transaction id; Finally closes the same connection.
                TtTran.FuncRollbackTransaction(strUniqueID)
                Throw
            Finally
                TtTran.FuncCloseConnection(strUniqueID)
            End Try

        End Function

#End Region

#Region "FnRtnListItem - Function called to retrive the list items queried in XXXSelect grid"
        ''' <summary>
        ''' Returns, as XML, the list items that FnRtnListItem yields for strPurpose. The message is
        ''' parsed only to set the shared fields and struniqueid; this method opens no connection of
        ''' its own, and the shared ds is replaced by the list.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim LclColnEntVar() As Collection
            Dim DateNow As String

            Try


                objXMLMsg.FuncGetXMLString(strxml, LclColnEntVar, ds, strerrmsg, ScrXmlSchema)
                mode = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evOprtnTag")
                strconn = objGarranixConfig.GetCnStr
                strScreen = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evLogDt")
                DateNow = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evDateTime")
                strscrId = objWELNONOGEN.FnRtnEntColValue(LclColnEntVar, "evScrId")
                struniqueid = strScreen & strCrtdBy & DateNow
                ds = New DataSet
                ObjWELNONO.FuncInitComp()
                ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)

                Return objTdll.FnDSToXML(ds)

            Catch
                Throw
            End Try
        End Function
#End Region

#Region "FnCallFrmUIEvent - Called from UI,used to trigger any js event or to refresh the modules or call code in the server via event"
        ''' <summary>
        ''' Sets the entity evTASKNAME from the IsParent flag of the first row: "TopLevel D" when it
        ''' equals True, otherwise "TopLevelEn". It returns the shared StrRet array with "-1" and
        ''' the rebuilt XML. With no declared return type, the array comes back typed as Object.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("IsParent") = True Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        End Function
#End Region

#End Region

#Region "Private Functions/Procedures"


#Region "FnAssignToDS - Helper function to assign values to ds column"
        ''' <summary>
        ''' Adds ItmName as a new string column of the first table and sets it on the first row. The
        ''' column must not already exist and the table must have a row, or Columns.Add or Rows(0)
        ''' throws. A Nothing value throws at ToString.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "FnAssignAddsToDS - Helper function to insert address id values to ds column"
        ''' <summary>
        ''' Adds audit and key columns to an address DataSet, parsed from strAddsXml, and returns it
        ''' through FnXMLInAttrFrmt. It reads the fields struniqueid and strScreen, so it depends on
        ''' their values from an earlier FnSetToDB call in the same request.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

            Try
                Dim retXml As String
                Dim DataSet As New DataSet
                Dim dTable As New DataTable
                Dim strundelval(2) As String

                DataSet = objTDll.FnXMLToDS(strAddsXml, "")
                ' For NC/GC, a "0" from FnChkApprv marks the address approved by "Auto" on
                ' AccessdDt; any other result leaves the approval columns empty with SENDTOEDIT
                ' "Y". MC sets only the modification columns, and other operations add none of
                ' these.
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strundelval = objuna.FnChkApprv(struniqueid, strScreen)
                    If strundelval(0) = "0" Then
                        Me.FnAssignToDSAdd(DataSet, "LSTAPPRVDBY", "Auto")
                        Me.FnAssignToDSAdd(DataSet, "LSTAPPRVDDT", AccessdDt)
                        Me.FnAssignToDSAdd(DataSet, "APPROVE", "Y")
                        Me.FnAssignToDSAdd(DataSet, "REJECT", "N")
                        Me.FnAssignToDSAdd(DataSet, "SENDTOEDIT", "N")
                    Else
                        Me.FnAssignToDS(DataSet, "LSTAPPRVDBY", "")
                        Me.FnAssignToDS(DataSet, "LSTAPPRVDDT", "")
                        Me.FnAssignToDS(DataSet, "APPROVE", "N")
                        Me.FnAssignToDS(DataSet, "REJECT", "")
                        Me.FnAssignToDS(DataSet, "SENDTOEDIT", "Y")
                    End If
                    Me.FnAssignToDSAdd(DataSet, "CRTDBY", AccessdBy)
                    Me.FnAssignToDSAdd(DataSet, "CRTDDT", AccessdDt)
                ElseIf Oprtn = "MC" Then
                    Me.FnAssignToDSAdd(DataSet, "LSTMODBY", AccessdBy)
                    Me.FnAssignToDSAdd(DataSet, "LSTMODDT", AccessdDt)
                End If
                ' PURPOSE, ID and SUBID are added for every operation, so none of them may already
                ' be present in the input.
                Me.FnAssignToDSAdd(DataSet, "PURPOSE", Purp)
                Me.FnAssignToDSAdd(DataSet, "ID", KeyFldID)
                Me.FnAssignToDSAdd(DataSet, "SUBID", SubID)

                retXml = objTDll.FnXMLInAttrFrmt(DataSet)
                Return retXml
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "FnAssignToDSAdd - Helper function to assign values to ds column"
        ''' <summary>
        ''' Same steps and preconditions as FnAssignToDS: a new string column on the first table,
        ''' set on its first row.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region


#End Region

#Region "Functions used for setting tag values in xml"
        'This function accepts an xml string and replaces a given value for a
        'a specified tag name between the XML tags
        Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
            ' Only the first element with TagName, in document order, is changed. If the document
            ' has no such element, elemNode is Nothing and setting InnerXml throws
            ' NullReferenceException.
            Dim ObjXmlDoc As New XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
            ' input.
            ObjXmlDoc.XmlResolver = Nothing
            ObjXmlDoc.LoadXml(XMLStr)

            Dim elemNode As XmlElement
            elemNode = CType(ObjXmlDoc.GetElementsByTagName(TagName).Item(0), XmlElement)
            ' The value is parsed as markup, not set as text. For example, "a&b" throws
            ' XmlException, while "a&amp;b" is stored as the text "a&b".
            elemNode.InnerXml = value
            ' The whole document is returned as markup, not only the changed element.
            Return (ObjXmlDoc.InnerXml)
        End Function

        ' Given an input XML string the function returns the value
        'enclosed by the specified TagName
        Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
            ' Shared, so callers need no instance. Like SetTagValue, it parses without a resolver
            ' and reads only the first element with TagName.
            Dim ObjXmlDoc As New XmlDocument
            ObjXmlDoc.XmlResolver = Nothing
            ObjXmlDoc.LoadXml(Str)
            Dim objNodeList As XmlNodeList = ObjXmlDoc.GetElementsByTagName(TagName)
            If objNodeList.Count > 0 Then
                ' InnerXml keeps markup and escapes, so stored text "a&b" comes back as "a&amp;b".
                ' A missing tag gives "".
                Return (objNodeList.Item(0).InnerXml)
            Else
                Return ("")
            End If
        End Function

#End Region
    End Class

End Namespace
