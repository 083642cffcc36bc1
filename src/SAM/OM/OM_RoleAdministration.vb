#Region " Imports "
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.SAM
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized

#End Region

#Region " OM_CommDs  "


#End Region

#Region " Class - OM_CommDs - Auth  "


#End Region

#Region " End Class - OM_CommDs "
Namespace SAM.OM
    Partial Public Class OM_RoleAdministration

#Region "Declararions"
        ''' <summary>
        ''' Role administration logic for one screen: each public function takes an XML message,
        ''' parses it into the entity-variable collections ColnEntVar and the shared DataSet ds,
        ''' reads menu, user, date, language and branch values from those collections, and hands the
        ''' work to objBL, objdal, objuna (pending-approval records) and objdraft (drafts).
        ''' FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB build a connection id from menu id, user id
        ''' and evDateTime, open a connection under it and close it in Finally. Replies are string
        ''' arrays whose element 0 is a status code and element 1 the XML rebuilt with
        ''' FuncSetXMLString. Fields such as ds, strerrmsg and StrRet persist between calls on one
        ''' instance.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New WELNONO.SAM.BL.ClsBL_RoleAdministration
        Dim objdal As New WELNONO.SAM.DAL.clsDAL_RoleAdministration
        Dim ObjWELNONO As New clsWELNONO
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Shared DataSet that FuncGetXMLString is relied on to fill, because each public function
        ''' reads its first table's row 0 right after the parse. That row carries UsrRoleID,
        ''' Description, HDU_PK_ID and KeyFields. Values left in it by one call stay until the next
        ''' parse.
        ''' </summary>
        Dim ds As DataSet
        Dim dsreturn As DataSet
        ''' <summary>
        ''' Connection and transaction holder for FnSetToDB and FnFetchFrmDB. Every call on it
        ''' passes the id that names the connection, so create, begin, commit or roll back, and
        ''' close must all use the same id string.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Copy of ds that receives the audit columns (LstApprvdDt/By, LSTMODDT/BY). Because
        ''' FnAssignToDS adds new columns, stamping a copy keeps ds free of them, and ds is what
        ''' goes back to the caller.
        ''' </summary>
        Dim dsby As New DataSet
        Dim ds1 As New DataSet
        ''' <summary>
        ''' Outer DataSet from FnApprove in mode A. Its row 0, column 0 holds the pending record's
        ''' own XML, and its later columns hold extra values that are copied onto the role row.
        ''' </summary>
        Dim dssupd As New DataSet
        Dim dsdraft As New DataSet
        Dim colparam As Collection

        Dim dss As New DataSet
        Dim dsnew As New DataSet
        Dim DsSel As New DataSet
        Dim passval As String
        ''' <summary>
        ''' Operation tag read from evOprtnTag; it selects the branch taken in FnSetToDB.
        ''' </summary>
        Dim mode As String
        Dim strerrmsg As String
        Dim KeyFieldValue As String
        Private _ScrXmlSchema As String
        Dim strconn As String
        ''' <summary>
        ''' StrRet is returned as it stands by the H branch of FnFetchFrmDB and by FnCallFrmUIEvent.
        ''' Arrays are references, so a caller holding that result sees it change when a later call
        ''' on this instance writes into StrRet.
        ''' </summary>
        Dim StrRet(2) As String
        Dim strScreen As String
        Dim StrScrId As String

        ''' <summary>
        ''' StrLclRet is replaced by each helper's returned array and then patched in place. Element
        ''' 0 is the status tested after each step, and element 1 ends up as the reply XML.
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim struniqueid As String
        ''' <summary>
        ''' Role id taken from UsrRoleID in row 0. It is the record key for pending-record,
        ''' role-status and role-select calls.
        ''' </summary>
        Dim strScrMnVal As String
        Dim strmode As String
        Dim tranmode1, tranmode2 As Boolean
        Dim strscreenxml As String
        Dim strMsgID As String
        Dim strtxnflag As String
        Dim strScrChangXML As String
        ''' <summary>
        ''' HDU_PK_ID from row 0. It keys draft reads and deletes and the pending-record read in
        ''' mode U.
        ''' </summary>
        Dim strPKID As String
        ''' <summary>
        ''' Column read as the role id in FnDeleteFrmDB.
        ''' </summary>
        ReadOnly KeyField1 As String = "UsrRoleID"
        Dim strlang As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' When not empty, FnSetToDB tries to file the pending change under this parent menu id,
        ''' using _ParentXML as the payload.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String

#End Region

#Region " Public Functions   "
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get

            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                ' FnSetToDB compares this with "". VB treats Nothing as equal to an empty string,
                ' so an unset value also skips the parent-menu step.
                Return _ParentMnuId
            End Get

            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                ' Payload passed to FnInsertUnAuth under the parent menu when the parent already
                ' has a pending record.
                Return _ParentXML
            End Get

            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property

        ''' <summary>
        ''' Prepares the screen's opening XML. It parses the message into a local DataSet named
        ''' DETAIL, stamps the branch id (evBrId) into the KeyFields column of row 0, and returns
        ''' "-1" with the rebuilt XML. The parsed table needs a row 0 and a KeyFields column;
        ''' otherwise the indexing throws and the Catch rethrows it unchanged.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String) As String()
            Try
                Dim dsNew As New DataSet
                Dim strKeyFields As String
                Dim strRetArr(2) As String
                dsNew.DataSetName = "DETAIL"

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsNew, strerrmsg, _ScrXmlSchema)
                strKeyFields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsNew.Tables(0).Rows(0)("KeyFields") = strKeyFields

                strRetArr(0) = "-1"
                strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsNew, strerrmsg)
                Return strRetArr
            Catch
                Throw
            Finally
            End Try
        End Function

        '***********************************************************************************
        'Objective          : Saves, confirms, approves or rejects the role according to the operation tag
        'Parameters         : String - XML Content with Fields Values , String All Owovver Ride flags
        'Return Type        : Array of String
        '***********************************************************************************

        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Dim RetFrmModFunc, UniqueID As String

            Try
                Dim IsHist As String
                ' Statusval acts as a rollback flag. It is set whenever a step returns "0", and at
                ' the end of each branch True means roll back and False means commit. A "0" from a
                ' helper is therefore treated as failure throughout this function.
                Dim Statusval As Boolean = False
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Dim strTime As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' Connection key built by plain concatenation: menu "M1", user "U7" and evDateTime
                ' "1030" give "M1U71030". Every objtxn, objBL, objdal, objuna and objdraft call
                ' below passes it.
                UniqueID = strScreen & strCrtdBy & strTime
                Dim strkeyfields As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' KeyFields is set before any serialization, so every XML sent to the helpers and
                ' back to the caller carries the branch id.
                ds.Tables(0).Rows(0)("KeyFields") = strkeyfields

                strScrMnVal = ds.Tables(0).Rows(0)("UsrRoleID")
                strPKID = ds.Tables(0).Rows(0)("HDU_PK_ID")

                Dim stDesc As String = ds.Tables(0).Rows(0)("Description")

                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                passval = objTDll.FnDSToXML(ds)

                strconn = objBbkConfig.GetCnStr
                ' The connection is opened before branching so that every mode shares it. The
                ' Finally block closes it even when a branch returns early.
                objtxn.FuncCreateConnection(UniqueID, strconn)

                ' Insert of a new role. FnChkRole runs first, and a "0" from it returns the error
                ' at once, before any transaction is begun.
                If mode = "NC" Or mode = "GC" Then 'New Confirm
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkRole(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    strtxnflag = "Y"
                    ' FnChkApprv is called before the transaction starts. A "0" reply takes the
                    ' direct path, where the row is inserted already stamped with LstApprvdDt and
                    ' LstApprvdBy "AUTO". Any other reply inserts the row as submitted and then
                    ' files a pending copy through objuna.
                    StrLclRet = objuna.FnChkApprv(UniqueID, strScreen)
                    objtxn.FuncBeginTransaction(UniqueID, IsolationLevel.ReadCommitted)
                    If StrLclRet(0) = "0" Then
                        dsby = ds.Copy()

                        FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                        IsHist = FnIsHistory(UniqueID, StrScrId, strScreen)
                        StrLclRet = objdal.FuncRoleInsert(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), IsHist, allowoverride)
                        If StrLclRet(0) = "0" Then
                            Statusval = True
                        End If
                        strerrmsg = StrLclRet(1)
                    Else

                        IsHist = FnIsHistory(UniqueID, StrScrId, strScreen)
                        StrLclRet = objdal.FuncRoleInsert(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), IsHist, allowoverride)

                        If StrLclRet(0) = "0" Then
                            Statusval = True
                        End If
                        strerrmsg = StrLclRet(1)
                        ' Snapshot of ds as XML, stored with the pending record filed below.
                        strScrChangXML = objTDll.FnDSToXML(ds)
                        ' With a parent menu set, a "0" from the parent fetch files the change
                        ' under the parent with _ParentXML. If that insert then returns "-1", a
                        ' second pending record is filed under this screen. With any other fetch
                        ' result, or no parent menu, the change is filed under this screen only.
                        If _ParentMnuId <> "" Then

                            StrLclRet = objuna.FnFetchFrmUnAuth(UniqueID, _ParentMnuId, strScrMnVal, strkeyfields)
                            If StrLclRet(0) = "0" Then
                                'FuncInsert multi

                                StrLclRet = objuna.FnInsertUnAuth(UniqueID, _ParentMnuId, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    Statusval = True
                                End If
                                If StrLclRet(0) = "-1" Then

                                    StrLclRet = objuna.FnInsertUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, strScrChangXML)
                                    'Update Unauthorised table with ScrMnVal and SCrId
                                    If StrLclRet(0) = "0" Then
                                        Statusval = True
                                    End If
                                    If Not StrLclRet(0) = "-1" Then
                                        RetFrmModFunc = "0"
                                    End If
                                Else
                                    RetFrmModFunc = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, strScrChangXML)
                                'Update Unauthorised table with ScrMnVal and SCrId
                                If StrLclRet(0) = "0" Then
                                    Statusval = True
                                End If
                                If Not StrLclRet(0) = "-1" Then
                                    RetFrmModFunc = "0"
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, strScrChangXML)
                            'Update Unauthorised table with ScrMnVal and SCrId
                            If StrLclRet(0) = "0" Then
                                Statusval = True
                            End If
                            If Not StrLclRet(0) = "-1" Then
                                RetFrmModFunc = "0"
                            End If
                        End If
                    End If
                    ' For GC, the draft keyed by HDU_PK_ID is deleted in the same transaction, so
                    ' a "0" from the delete also rolls back the insert.
                    If mode = "GC" Then

                        StrRet = objdraft.FnDeleteDraft(UniqueID, strPKID)
                        If StrRet(0) = "0" Then
                            Statusval = True
                        End If
                    End If
                    ' Element 0 is rewritten from the flag: "0" after rollback, "-1" after commit.
                    ' Example: FuncRoleInsert returns "-1" and FnInsertUnAuth returns "0";
                    ' Statusval becomes True, the transaction rolls back and the caller gets "0".
                    If Statusval = True Then
                        objtxn.FuncRollbackTransaction(UniqueID)
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncCommitTransaction(UniqueID)
                        StrLclRet(0) = "-1"
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf mode = "MC" Then

                    ' MC saves changes to an existing role. Like NC, it asks FnChkApprv before
                    ' beginning the transaction and picks a direct or pending path from its reply.
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnChkApprv(UniqueID, strScreen)
                    objtxn.FuncBeginTransaction(UniqueID, IsolationLevel.ReadCommitted)
                    If StrLclRet(0) = "0" Then

                        ' Direct path: the update carries record status "N", with LSTMODDT and
                        ' LSTMODBY stamped on the copy.
                        Dim strRecstatus As String = "N"

                        Dim strModHist As String = FnIsHistory(UniqueID, StrScrId, strScreen)
                        dsby = ds.Copy()

                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncRoleUpdate(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strRecstatus, strModHist)
                        If StrLclRet(0) = "0" Then
                            Statusval = True
                        End If
                    Else

                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' When the fetch for this role returns "0", the role row is updated with
                        ' status "M" and a pending copy is filed, parent first, as in NC. Any
                        ' other fetch result instead makes FnUpdateUnAuth replace the stored
                        ' record with the new screen XML.
                        StrRet = objuna.FnFetchFrmUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields)
                        If StrRet(0) = "0" Then
                            Dim strRecstatus As String = "M"
                            Dim strModHist As String = FnIsHistory(UniqueID, StrScrId, strScreen)
                            dsby = ds.Copy()
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            StrLclRet = objdal.FuncRoleUpdate(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strRecstatus, strModHist)
                            If StrLclRet(0) = "0" Then
                                Statusval = True
                            End If
                            If _ParentMnuId <> "" Then

                                StrLclRet = objuna.FnFetchFrmUnAuth(UniqueID, _ParentMnuId, strScrMnVal, strkeyfields)
                                If StrLclRet(0) = "0" Then
                                    'FuncInsert multi

                                    StrLclRet = objuna.FnInsertUnAuth(UniqueID, _ParentMnuId, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        Statusval = True
                                    End If
                                    If StrLclRet(0) = "-1" Then

                                        StrLclRet = objuna.FnInsertUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, strscreenxml)
                                        'Update Unauthorised table with ScrMnVal and SCrId
                                        If StrLclRet(0) = "0" Then
                                            Statusval = True
                                        End If
                                        If Not StrLclRet(0) = "-1" Then
                                            RetFrmModFunc = "0"
                                        End If
                                    Else
                                        RetFrmModFunc = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, strscreenxml)
                                    'Update Unauthorised table with ScrMnVal and SCrId
                                    If StrLclRet(0) = "0" Then
                                        Statusval = True
                                    End If
                                    If Not StrLclRet(0) = "-1" Then
                                        RetFrmModFunc = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strCrtdBy, strCrtdDt, strscreenxml)
                                'Update Unauthorised table with ScrMnVal and SCrId
                                If StrLclRet(0) = "0" Then
                                    Statusval = True
                                End If
                                If Not StrLclRet(0) = "-1" Then
                                    RetFrmModFunc = "0"
                                End If
                            End If

                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strscreenxml, strCrtdBy, strCrtdDt)
                            If StrLclRet(0) = "0" Then
                                Statusval = True
                            End If

                        End If
                    End If
                    ' The message depends only on the last call made in the branch: "-1" gives
                    ' P001 and anything else gives E001. Element 0 is not rewritten from Statusval
                    ' here, so the caller sees that last call's code.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If Statusval = True Then
                        objtxn.FuncRollbackTransaction(UniqueID)
                    Else
                        objtxn.FuncCommitTransaction(UniqueID)
                    End If
                    Return StrLclRet
                ElseIf mode = "NF" Or mode = "GF" Then
                    'New Verified/forward Draft
                    tranmode2 = objtxn.FuncBeginTransaction(UniqueID, IsolationLevel.ReadCommitted)
                    ' NF and GF store the whole screen XML as a draft keyed by menu, role id and
                    ' branch. No role row is written.
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(ds)


                    StrLclRet = objdraft.FnInsertDraft(UniqueID, strScreen, strScrMnVal, strkeyfields, stDesc, strscreenxml, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    ' Commit follows a "-1" from FnInsertDraft; every other result rolls back.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(UniqueID)
                    Else
                        objtxn.FuncRollbackTransaction(UniqueID)
                    End If

                    Return StrLclRet
                ElseIf mode = "R" Then
                    ' R rejects the pending record, then updates the role row with status "R". A
                    ' "0" from either call rolls both back.
                    tranmode2 = objtxn.FuncBeginTransaction(UniqueID, IsolationLevel.ReadCommitted)
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnReject(UniqueID, strScreen, strScrMnVal, strkeyfields)
                    If StrLclRet(0) = "0" Then
                        Statusval = True
                    End If
                    Dim strRecstatus As String = "R"

                    Dim strModHist As String = FnIsHistory(UniqueID, StrScrId, strScreen)

                    StrLclRet = objdal.FuncRoleUpdate(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strRecstatus, strModHist)
                    If StrLclRet(0) = "0" Then
                        Statusval = True
                    End If
                    ' The message reflects only FuncRoleUpdate's result: P004 on "-1", E001
                    ' otherwise.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    ' On commit, element 0 is forced to "-1". On rollback it keeps
                    ' FuncRoleUpdate's code.
                    If Statusval = True Then
                        objtxn.FuncRollbackTransaction(UniqueID)
                    Else
                        objtxn.FuncCommitTransaction(UniqueID)
                        StrLclRet(0) = "-1"
                    End If

                    Return StrLclRet
                ElseIf mode = "A" Then
                    ' A approves the pending record, and FnApprove's code selects the outcome. "1"
                    ' applies the approved data; "2" reports P014 and is returned as "-1"; "3",
                    ' "4" and "5" report P007, V040 and P008. Any code other than "1" or "2" sets
                    ' the rollback flag, e.g. "4" rolls back and returns "4" with V040.
                    tranmode2 = objtxn.FuncBeginTransaction(UniqueID, IsolationLevel.ReadCommitted)
                    StrLclRet = objuna.FnApprove(UniqueID, strScreen, strScrMnVal, strkeyfields, strCrtdBy, strCrtdDt)
                    strtxnflag = "Y"
                    If Not StrLclRet(0) = "1" And Not StrLclRet(0) = "2" Then
                        Statusval = True
                    End If

                    If StrLclRet(0) = "1" Then
                        ' The reply is nested: StrLclRet(1) is XML whose first cell holds the
                        ' pending record's own XML, so it is decoded twice. ds is then replaced by
                        ' that record.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        ds = ds1.Copy()
                        Dim tmpcnt As Integer
                        ' Columns from index 1 on are appended to ds by name, skipping column 0,
                        ' which held the nested XML. For an outer table with columns [Xml, A, B],
                        ' A and B are added. FnAssignToDS adds each as a new column, so none of
                        ' those names may already exist in ds.
                        For tmpcnt = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(tmpcnt).ToString, dssupd.Tables(0).Rows(0)(tmpcnt))
                        Next
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim strRecstatus As String = "N"

                        Dim strModHist As String = FnIsHistory(UniqueID, StrScrId, strScreen)

                        StrLclRet = objdal.FuncRoleUpdate(UniqueID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strRecstatus, strModHist)
                        If StrLclRet(0) = "0" Then
                            Statusval = True
                        End If
                        ' The pending record is deleted after the role update. The delete's result
                        ' alone chooses between P003 ("-1") and P007.
                        StrLclRet = objuna.FnDeleteUnAuth(UniqueID, strScreen, strScrMnVal, strkeyfields)
                        If StrLclRet(0) = "0" Then
                            Statusval = True
                        End If

                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "P007"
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

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                    If Statusval = True Then
                        objtxn.FuncRollbackTransaction(UniqueID)
                    Else
                        objtxn.FuncCommitTransaction(UniqueID)
                    End If

                    ' In the "1" case, the reply is built from the approved record now held in ds,
                    ' not from the submitted one.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            Catch
                ' Any exception rolls back the transaction named by UniqueID and is then rethrown.
                ' Finally closes the connection whether the branch returned or threw.
                objtxn.FuncRollbackTransaction(UniqueID)
                Throw
            Finally
                objtxn.FuncCloseConnection(UniqueID)
            End Try
        End Function

        '***********************************************************************************
        'Objective          : This Function Will invoke Selct Command and form DataSet
        'Parameters         : String - XML Content with Fields Values
        'Return Type        : Array of String
        '***********************************************************************************
        Public Function FnFetchFrmDB(ByVal strXml As String) As String()
            ' FnFetchFrmDB loads screen data according to evOprtnTag (M, N, G, U, H or V). It
            ' opens a connection under struniqueid but never begins a transaction, and closes the
            ' connection in Finally.
            Dim strkeyfields As String

            Dim tmpcnt As Integer
            Try
                colparam = New Collection
                Dim strOprtnMode As String
                Dim dsselect As DataSet
                Dim StrRetTemp(2) As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strOprtnMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables(0).Rows(0)("HDU_PK_ID")

                strconn = objBbkConfig.GetCnStr

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Dim strTime As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strScreen & strCrtdBy & strTime
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strkeyfields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Branch id goes into KeyFields before any branch serializes ds.
                ds.Tables(0).Rows(0)("KeyFields") = strkeyfields
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                objuna.FuncInitComp()
                strScrMnVal = ds.Tables(0).Rows(0)("UsrRoleID")


                If strOprtnMode = "M" Then
                    Dim dsselectstatid As DataSet
                    dsselect = New DataSet
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' In mode M, a "-1" from FnGetRole is passed back as an error: element 0
                    ' becomes "0" and element 1 carries its message.
                    StrLclRet = objBL.FnGetRole(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "-1" Then

                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strkeyfields)


                    ' When FuncGetRoleStatus returns "-1", its SendToEdit, LstModBy and LstModDt
                    ' values are copied into the entity variables evRecModifiedStatus,
                    ' evModifiedBy and evModifiedDate, which travel in the reply envelope. The
                    ' same block repeats in U, H and V.
                    StrRetTemp = objdal.FuncGetRoleStatus(struniqueid, strScrMnVal)
                    If StrRetTemp(0) = "-1" Then
                        dsselectstatid = New DataSet

                        dsselectstatid = objTDll.FnXMLToDS(StrRetTemp(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsselectstatid.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsselectstatid.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsselectstatid.Tables(0).Rows(0)("LstModDt"))
                        dsselectstatid = Nothing
                    End If
                    ' Branching on the pending-record fetch. "6" adds P010. Any other non-"0" code
                    ' loads UsrRoleID and Description from the nested pending XML. "0" loads the
                    ' live role through FuncRoleSelect. Element 0 stays the fetch code, except in
                    ' the "0" case, where it becomes "-1".
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    ElseIf Not StrLclRet(0) = "0" Then
                        dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                        dsselect = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")
                        ds.Tables(0).Rows(0)("UsrRoleID") = dsselect.Tables(0).Rows(0)("UsrRoleID")
                        ds.Tables(0).Rows(0)("Description") = dsselect.Tables(0).Rows(0)("Description")

                        strkeyfields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                        ds.Tables(0).Rows(0)("KeyFields") = strkeyfields
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        DsSel = objTDll.FnXMLToDS(objdal.FuncRoleSelect(struniqueid, strScrMnVal), "")
                        If DsSel.Tables.Count > 0 Then

                            dss = DsSel.Copy()
                            ' Columns.Add throws on a duplicate name, so the selected table must
                            ' not already have KeyFields. When Tables.Count > 0, row 0 must also
                            ' exist.
                            dss.Tables(0).Columns.Add("KeyFields")
                            dss.Tables(0).Rows(0)("KeyFields") = strkeyfields
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else

                            StrLclRet(0) = "-1"
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    End If
                    Return StrLclRet
                ElseIf strOprtnMode = "N" Then

                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' In mode N, a "0" or "-1" from FnChkRole is returned at once, carrying the
                    ' message from its element 1.
                    StrLclRet = objBL.FnChkRole(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If


                ElseIf strOprtnMode = "G" Then
                    ' G copies the draft into ds by column position, so the draft table must share
                    ' ds's column order and have at least as many columns. HDU_PK_ID is restored
                    ' afterwards because the positional copy overwrites it.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                        For tmpcnt = 0 To ds.Tables(0).Columns.Count - 1
                            ds.Tables(0).Rows(0)(tmpcnt) = dsdraft.Tables(0).Rows(0)(tmpcnt)

                        Next


                        ds.Tables(0).Rows(0)("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Return StrLclRet

                    End If

                ElseIf strOprtnMode = "U" Then
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ' The pending record comes back nested like the others: outer XML, then the
                    ' record's XML in row 0, column 0.
                    dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                    ' strScrMnVal is replaced by the pending copy's role id after
                    ' FnReturnRecStatusEnt has run, so only the FuncGetRoleStatus call below sees
                    ' the new id.
                    strScrMnVal = dsnew.Tables(0).Rows(0)("UsrRoleID")

                    StrRetTemp = objdal.FuncGetRoleStatus(struniqueid, strScrMnVal)
                    If StrRetTemp(0) = "-1" Then
                        Dim dsselectstatid As DataSet
                        dsselectstatid = New DataSet

                        dsselectstatid = objTDll.FnXMLToDS(StrRetTemp(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsselectstatid.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsselectstatid.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsselectstatid.Tables(0).Rows(0)("LstModDt"))
                        dsselectstatid = Nothing
                    End If

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                    Return StrLclRet

                ElseIf strOprtnMode = "H" Then
                    ' H reads by HDU_PK_ID through SelectRole_H and copies UsrRoleID and
                    ' Description onto ds. The status lookup still uses strScrMnVal from the
                    ' submitted row.
                    KeyFieldValue = ds.Tables(0).Rows(0)("HDU_PK_ID")
                    dss = objTDll.FnXMLToDS(objdal.SelectRole_H(struniqueid, KeyFieldValue), "")
                    ds.Tables(0).Rows(0)("UsrRoleID") = dss.Tables(0).Rows(0)("UsrRoleID")
                    ds.Tables(0).Rows(0)("Description") = dss.Tables(0).Rows(0)("Description")
                    strkeyfields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                    ds.Tables(0).Rows(0)("KeyFields") = strkeyfields
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                    StrRetTemp = objdal.FuncGetRoleStatus(struniqueid, strScrMnVal)
                    If StrRetTemp(0) = "-1" Then
                        Dim dsselectstatid As DataSet
                        dsselectstatid = New DataSet

                        dsselectstatid = objTDll.FnXMLToDS(StrRetTemp(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsselectstatid.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsselectstatid.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsselectstatid.Tables(0).Rows(0)("LstModDt"))
                        dsselectstatid = Nothing
                    End If
                    ' The reply uses the shared StrRet array, always with "-1".
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Return StrRet
                ElseIf strOprtnMode = "V" Then

                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' In mode V, a "0" from FnGetApprovedRole returns its message at once with
                    ' element 0 "0".
                    StrLclRet = objBL.FnGetApprovedRole(struniqueid, strScrMnVal, strerrmsg, strlang)
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "0"


                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    DsSel = objTDll.FnXMLToDS(objdal.FuncRoleSelect(struniqueid, strScrMnVal), "")
                    ' With no live row for the role, the reply is the validation message V017 with
                    ' element 0 "0".
                    If DsSel.Tables(0).Rows.Count = "0" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validations", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    ds.Tables(0).Rows(0)("UsrRoleID") = DsSel.Tables(0).Rows(0)("UsrRoleID")
                    ds.Tables(0).Rows(0)("Description") = DsSel.Tables(0).Rows(0)("Description")

                    strkeyfields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                    ds.Tables(0).Rows(0)("KeyFields") = strkeyfields
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprtnMode, strkeyfields, "N", "N")
                    StrRetTemp = objdal.FuncGetRoleStatus(struniqueid, strScrMnVal)
                    If StrRetTemp(0) = "-1" Then
                        Dim dsselectstatid As DataSet
                        dsselectstatid = New DataSet

                        dsselectstatid = objTDll.FnXMLToDS(StrRetTemp(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsselectstatid.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsselectstatid.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsselectstatid.Tables(0).Rows(0)("LstModDt"))
                        dsselectstatid = Nothing
                    End If



                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                End If

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)

            End Try

        End Function

        '***********************************************************************************
        'Objective          : This Function Will delete the role and its unauthorised records
        'Parameters         : String - XML Content with Fields Values
        'Return Type        : Array of String
        '***********************************************************************************

        Public Function FnDeleteFrmDB(ByVal strXml As String) As String()

            ' The locals ColnEntVar, objuna and strconn hide the fields of the same names, so the
            ' shared objuna and objtxn are not used here. ds and strerrmsg are still the shared
            ' fields.
            Dim objcon As New DAComCon
            Dim objLclWELNONO As New clsWELNONO
            Dim dsDel As New DataSet
            Dim ColnEntVar() As Collection
            Dim strmode As String
            Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim tranflag As Boolean = False
            Dim struniqueID As String
            Try
                Dim StrLocRet(2) As String
                Dim ErrMsg As String
                Dim strconn As String
                Dim strscr As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strmode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strconn = objBbkConfig.GetCnStr
                Dim stBranch, stUsrId, strLogDate As String
                Dim struniq, stLang As String


                strscr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                stUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strLogDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                stBranch = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                Dim strTime As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueID = strscr & stUsrId & strTime
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' Role id read through KeyField1, i.e. the UsrRoleID column of row 0.
                struniq = ds.Tables(0).Rows(0)(KeyField1)
                objcon.FuncCreateConnection(struniqueID, strconn)

                objcon.FuncBeginTransaction(struniqueID, IsolationLevel.ReadCommitted)
                objdal.ScrXmlSchema = ScrXmlSchema
                ' Pending records for the role are removed first. Only a "-1" from that call leads
                ' on to FnDeleteRole. A "0" from either call sets tranflag, so both deletes are
                ' rolled back together.
                StrLocRet = objuna.FnDelUnAuthRecs(struniqueID, strscr, struniq, stBranch)
                If StrLocRet(0) = "0" Then
                    tranflag = True
                End If

                If StrLocRet(0) = "-1" Then
                    StrLocRet = objdal.FnDeleteRole(struniqueID, struniq)
                    If StrLocRet(0) = "0" Then
                        tranflag = True
                        ' E001 marks a failed role delete; P002 below marks success, with element
                        ' 0 set to "-1".
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    Else
                        StrLocRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    End If
                    StrLocRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Else
                    ' Any result other than "-1" from FnDelUnAuthRecs is returned as "0", with its
                    ' element 1 used as the message text.
                    StrLocRet(0) = "0"
                    strerrmsg = StrLocRet(1)
                    StrLocRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                If tranflag = True Then
                    objcon.FuncRollbackTransaction(struniqueID)
                Else
                    objcon.FuncCommitTransaction(struniqueID)
                End If
                Return StrLocRet
            Catch ex As Exception
                ' On an exception the local connection's transaction is rolled back and the error
                ' is rethrown; Finally then closes that connection.
                objcon.FuncRollbackTransaction(struniqueID)
                Throw
            Finally
                objcon.FuncCloseConnection(struniqueID)
            End Try

        End Function

        '***********************************************************************************
        'Objective          : Any Data associated with Screen Elements will be send though one parameter
        'Parameters         : String - Purpose , String - XML Content with Fields Values
        'Return Type        : String
        '***********************************************************************************
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Try
            Catch
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Sets evTASKNAME from the IsParent column of row 0: "TopLevel D" when it is True,
        ''' "TopLevelEn" otherwise. It then returns "-1" with the rebuilt XML in the shared StrRet.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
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

#End Region

#Region " Property Declarations          "

        'Key Property Declarations

        Public Property ScrXmlSchema() As String
            Get
                ' Passed to FuncGetXMLString at every parse and copied to objBL and objdal before
                ' their calls.
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property

        ' Public property declarations 
        Public Property ScrXmlCaption() As String
            Get
                ' Copied to objBL.ScrXmlCaption before the FnChkRole, FnGetRole and
                ' FnGetApprovedRole calls, and in mode A.
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property


#End Region

#Region "Local Private Functions"

        ''' <summary>
        ''' Adds ItmName as a new String column to the first table and writes ItmVal into row 0.
        ''' Columns.Add throws if the name already exists, so each name can be assigned only once
        ''' per DataSet; the first table must also have a row 0.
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
        ''' Same steps and rules as FnAssignToDS.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads XMLStr, replaces the inner XML of the first element named TagName, and returns the
        ''' whole document's markup. value is parsed as markup, so "&lt;a/&gt;" becomes a child
        ''' element. With no such tag, objNode is Nothing and the assignment throws.
        ''' </summary>
        Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String

            Dim objxml As New XmlDocument()
            Dim objxmlnl As XmlNodeList

            objxml.LoadXml(XMLStr)

            objxmlnl = objxml.GetElementsByTagName(TagName)
            Dim objNode As XmlElement
            objNode = objxmlnl.Item(0)
            objNode.InnerXml = value

            Return objxml.InnerXml

        End Function

        ''' <summary>
        ''' Returns the inner XML of the first element named TagName, or "" when there is none. For
        ''' "&lt;r&gt;&lt;Id&gt;5&lt;/Id&gt;&lt;/r&gt;" and "Id" it returns "5". Str must be
        ''' well-formed, or LoadXml throws.
        ''' </summary>
        Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
            Dim objxml As New XmlDocument()
            Dim objxmlnl As XmlNodeList
            objxml.LoadXml(Str)
            objxmlnl = objxml.GetElementsByTagName(TagName)
            If objxmlnl.Count > 0 Then
                Return objxmlnl(0).InnerXml
            Else
                Return ""
            End If

        End Function



#End Region

    End Class
End Namespace

#End Region
