' Handles a screen's XML requests to view, save, approve, reject and delete the leave-block state
' of a user. Each public method parses the incoming XML into a DataSet plus an entity-variable
' collection. It then picks a branch from the evOprtnTag value and calls data-access, draft and
' pending-record helpers. It wraps the status and appended messages back into reply XML. A key
' joined from menu id, user id and request date-time names the connection and transaction, so
' every create, begin, commit, rollback and close for one request must pass the same string. Most
' working values sit in instance fields that each call overwrites.
Imports System.Xml
Imports TTDataAccess
Imports WELNONO.SAM.DAL
Imports System.Data.SqlClient
Imports WELNONO.SAM.BL
Imports TTUnAuthorized = WELNONOFRW.FRW.TTUnAuthorized

Namespace SAM.OM
#Region "USER SETUP"
Public Class OM_UserLeaveUnBlock
#Region "Variable Declartion"
    ''' <summary>
    ''' Built once per instance from Environment.MachineName and never reassigned, being ReadOnly.
    ''' </summary>
    Private ReadOnly ServerName As Object = "WinNT://" & Environment.MachineName & ",computer"   'Computer Name parameter is given on which user account will create.
    Private ObjDALComm As New WELNONO.SAM.DAL.ClsCommon
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New WELNONO.SAM.BL.clsBL_UserLeaveUnBlock
    Private objdal As New WELNONO.DAL_SysAdmin.clsDAL_UserLeaveUnBlock
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private passval As String
    ''' <summary>
    ''' Filled by FuncGetXMLString on every parse and read through FnRtnEntColValue.
    ''' FnChngEntColValues can alter it before FuncSetXMLString writes it back into the reply, so
    ''' status flags set there reach the caller.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ds As DataSet
    Private dsreturn As DataSet
    Private mode As String
    Private Dsparam As New DataSet
    Private Returnval As String
    Private strFetch As String
    Private strerrmsg As String
    Private _ScrXmlSchema As String
    Private strconn As String
    ''' <summary>
    ''' The column FnDeleteFrmDB reads from the first row to find the user whose pending records it
    ''' deletes.
    ''' </summary>
    Private ReadOnly KeyField1 As String = "UsrID"
    ''' <summary>
    ''' Three slots, indexes 0 to 2, shared by every call that returns it. Slot 0 holds the status,
    ''' where "-1" is treated as success, and slot 1 holds the reply XML.
    ''' </summary>
    Private StrRet(2) As String
    Private strScreen As String
    Private strscrId As String
    Private StrLclRet(2) As String
    Private strCrtdBy, strCrtdDt, strCrtdDtTime As String
    ''' <summary>
    ''' Set by FnSetToDB, FnFetchFrmDB and FnRtnListItem. FnAssignAddsToDS reads the value left
    ''' here, so it must run after one of those methods has set it.
    ''' </summary>
    Private struniqueid As String
    Private strScrMnVal As String
    Private tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Keeps connections and transactions under a string key. Create, begin, commit, rollback and
    ''' close must all receive the same struniqueid for one request.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private strtxnflag As String
    Private strScrChangXML As String
    Private strPKID As String
    Private StrMsgParam As String
    Private strerrmsg1 As String
    'objuna' and 'objdraft' declared for accessing functions in DLL Classes.
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New TTUnAuthorized.TTUnAuthorized
    Private dsby As New DataSet
    Private ds1 As New DataSet
    Private dssupd As New DataSet
    Private strscreenxml As String
    Private strMsgID As String
    Private dsdraft As New DataSet
    Private dss As New DataSet
    Private dssnew As New DataSet
    Private colparam As Collection
    ''' <summary>
    ''' Not filled by any shown method. The Z, H and V fetch branches take their copy path only when
    ''' it holds at least one table.
    ''' </summary>
    Private DsSel As New DataSet
    Private strlang As String
    Private dsnew As New DataSet
    Private dt As New DataTable
    Private objadd As DAL_Address = New DAL_Address
    Private ObjComm As New WELNONO.SAM.DAL.ClsCommon
    Private ObjADS As New WELNONOFRW.FRW.TTDirectoryServices.TTDirectoryServicesComponent
#End Region

    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Handed to the business-layer object, together with ScrXmlSchema, before its validations in
    ''' FnSetToDB and FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    Public Property ScrXmlSchema() As String
        ''' <value>Value is the XML Schema for the Screen</value>
        ''' <returns>Returns the XML Schema for the Screen</returns>
        ''' <remarks>The Class expects a XML Schema for the Screen to process function calls</remarks>
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    'To initialize the value of Blockcode whicle binding the page.
    Public Function FnInitPage(ByVal strXml As String) As String()
        ' Parses the request into a local ds that shadows the field, so the class-level DataSet is
        ' left as it was. It then copies evBrId into the KeyFields column of the first row and
        ' returns "-1" with the rebuilt XML. A missing table, row or KeyFields column raises an
        ' exception, which is rethrown unchanged.
        Try
            Dim ds As New DataSet
            Dim strKeyVal As String
            Dim strInitRet(2) As String
            ds.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strKeyVal = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables(0).Rows(0).Item("KeyFields") = strKeyVal
            strInitRet(0) = "-1"
            strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return strInitRet
        Catch
            Throw
        End Try
    End Function

    'To INSERT/MODIFY the value of setuser data into database.
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        ' The parse must come first: every event value and the first data row read below come from
        ' ds and ColnEntVar as filled here. A request without HDU_PK_ID or UsrID columns throws
        ' and lands in the Catch.
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            '''To get the value of MENU ID/SCREEN ID/CREATED BY/CREATED DATE/ CREATED TIME into local variable(s).
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Dim strKeyVal As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Dim strDateTim As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strconn = objBbkConfig.GetCnStr
            strPKID = ds.Tables(0).Rows(0)("HDU_PK_ID")
            ' For example, menu "MNU", user "ADMIN" and date-time "T1" give the key "MNUADMINT1".
            ' Two requests from one user on one menu with the same date-time string would share a
            ' key.
            struniqueid = strScreen & strCrtdBy & strDateTim

            strScrMnVal = ds.Tables(0).Rows(0)("UsrID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            passval = objTDll.FnDSToXML(ds)
            ' Each branch below calls FuncCreateConnection again with the same key before doing
            ' its own work.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            '''Condition to check the transaction mode(Modify)
            If mode = "MC" Or mode = "GC" Then
                ''modify condition
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                ' Takes the XML snapshot before ds and ColnEntVar are parsed again from strXml.
                ' The modify call therefore receives the serialized form and a freshly parsed
                ' DataSet.
                Dim strScrnXml As String = objTDll.FnDSToXML(ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' CDate on evDateTime throws InvalidCastException when the text is not a date.
                ' That sends control to the Catch, which rolls back and rethrows.
                StrLclRet = objdal.FuncModifyLeaveBlock(strScrnXml, struniqueid, ds, strCrtdBy, CDate(strCrtdDtTime))

                ' A failure returns status "0" with message P006 and rolls back.
                If StrLclRet(0) = "-1" Then
                    ''Set the success return string
                    StrRet(0) = "-1"
                    '''To get the common success message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    ''Set the error return string
                    StrRet(0) = "0"
                    ''To get the common error message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' Kept in a field only; the reply below is built from ds directly.
                strScrChangXML = objTDll.FnDSToXML(ds)
                ''Format and set the returning XML string from the function.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrRet
                '''Condition to check the transaction mode(Authorize)
            ElseIf mode = "MZ" Then

                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' The schema and caption must be copied before VerifyFields, since the business
                ' object parses strXml with them.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ''To handle the bussiness Layer validations.
                StrLclRet = objBL.VerifyFields(strXml, struniqueid)
                '''To Verify whether all the manadatory fields filled or not.
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' The early return happens before any transaction is begun. The Finally still
                    ' closes the connection under struniqueid.
                    StrLclRet(0) = "0"
                    Return StrLclRet
                End If
                ' The transaction starts only after validation passes, at read-committed level, so
                ' the pending-record writes and any direct modify commit or roll back together
                ' below.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UdtRcCommitted)
                strtxnflag = "Y"

                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                ' When FnChkApprv returns "0", no pending row is written and the block is lifted
                ' at once; the call ends with P001, or with E001 and a rollback when it fails.
                If StrLclRet(0) = "0" Then
                    Dim strApprv, strReject, strScrEdit As String
                    strApprv = "N"
                    strReject = "N"
                    ' Works on a copy, so the LSTMODDT and LSTMODBY columns are added to dsby and
                    ' never to ds, which stays as parsed for the reply XML. Adding either column
                    ' throws if the incoming data already has it.
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncModifyLeaveBlock(objTDll.FnDSToXML(dsby), struniqueid, dsby, strCrtdBy, CDate(strCrtdDtTime))
                Else
                    Dim strScrEdit, strApprv, strReject As String
                    ' The screen XML is taken from ds as parsed, so the stored pending record
                    ' holds the user's submitted values.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    strApprv = "Y"
                    strScrEdit = "Y"
                    ' A "0" status means no pending row exists for this screen, user and branch,
                    ' so one is inserted; any other status updates the existing row. The insert or
                    ' update result replaces StrLclRet and drives the message and commit below.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strKeyVal)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strKeyVal, "", strCrtdBy, strCrtdDt, strscreenxml)
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strKeyVal, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If
                ' The message is appended to strerrmsg first, so FuncSetXMLString carries P001 or
                ' E001 inside the returned XML.
                If StrLclRet(0) = "-1" Then
                    ''To get the common success message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    ''Format and set the returning XML string from the function.
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    ''Set the error return string
                    ''To get the common error message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    ''Format and set the returning XML string from the function.
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' Commit or rollback follows the same status after the reply is built. A failure
                ' still returns the formatted error XML to the caller rather than throwing.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

                '''Condition to check the transaction mode(New followed by Authorize)

            ElseIf mode = "NF" Or mode = "GF" Then
                ''Insert Condition
                strconn = objBbkConfig.GetCnStr
                ' The screen XML is saved as a draft keyed by screen, user id and branch; the
                ' block state itself is not modified in this branch.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UdtRcCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)

                ' "-1" yields message P005 and a commit. Any other status yields Err001 and a
                ' rollback, with status slot 0 passed through as the helper returned it.
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strKeyVal, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    ''To get the common success message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    ''To get the common error message.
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
            ElseIf mode = "R" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UdtRcCommitted)
                strtxnflag = "Y"

                ' Acts on the pending record for this screen, user and branch. "-1" gives P004 and
                ' a commit; anything else gives E001 and a rollback.
                StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strKeyVal)
                Dim strApprv, strReject As String
                strApprv = "R"
                strReject = "N"
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    ''To get the common error message.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    ''Format and set the returning XML string from the function.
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
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UdtRcCommitted)
                strtxnflag = "Y"
                ' The approve helper answers with a status code. "1" applies the pending change
                ' here. "2" reports P003 and is turned into "-1" so it commits. "3", "4" and "5"
                ' pick P007, Prc008 and P008 and roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strKeyVal, strCrtdBy, strCrtdDt)


                If StrLclRet(0) = "1" Then
                    ' On "1", slot 1 is XML whose first row's first cell is itself the saved
                    ' screen XML. It is parsed a second time into ds1, which replaces ds.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")

                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")

                    ds = ds1.Copy
                    Dim i As Integer
                    Dim strApprv, strReject As String
                    ' Column 0 is the nested screen XML already used, so copying starts at index
                    ' 1. With three columns, columns 1 and 2 are appended onto ds as string
                    ' columns holding their first-row values.
                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i).ToString)
                    Next
                    strApprv = "N"
                    strReject = "Y"
                    ' The modify receives the rebuilt ds, so the approved values plus the appended
                    ' columns are what get written.
                    StrLclRet = objdal.FuncModifyLeaveBlock(objTDll.FnDSToXML(ds), struniqueid, ds, strCrtdBy, CDate(strCrtdDtTime))
                    ' Its return value is not read. Only the modify status above picks P003 or
                    ' Err014 and decides commit or rollback.
                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strKeyVal)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "Err014"
                    End If

                    ''Details Return Code checking 
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P003"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    ' A status outside "1" to "5" leaves strMsgID holding whatever this field last
                    ' held, and that ID is what gets appended.
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "Prc008"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' As in the other branches, the message text here is read for the user's browser
                ' language.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                ' Only "-1" commits. On status "1" that means the modify succeeded; on "2" it was
                ' set above. Every other code rolls back.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' On status "1" the reply carries the approved record rebuilt from the pending
                ' data; otherwise it carries the incoming ds.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If
        Catch
            ' Any exception from a branch undoes the open transaction before rethrowing. The
            ' Finally then closes the connection under the same key.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            ' Runs on every exit, including the early validation return and thrown exceptions.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        ' Branches on evOprtnTag values "Z", "M", "G", "U", "H" and "V". A value outside these, or
        ' a branch that reaches no Return, leaves the function with its default result Nothing
        ' after the Finally closes the connection.
        Try
            colparam = New Collection
            Dim strRetVal(3) As String
            Dim strBrnRet(2) As String
            Dim strParam() As String
            'To get the data from data set.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim strmode As String
            'To get the Screen,video,and date and time and language locale id
            strmode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables(0).Rows(0)("HDU_PK_ID")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strDateTim As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strKeyVal As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Built the same way as in FnSetToDB, so one key names this request's connection from
            ' create through close.
            struniqueid = strScreen & strCrtdBy & strDateTim
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            objuna.FuncInitComp()
            strScrMnVal = ds.Tables(0).Rows(0)("UsrID")
            If strmode = "Z" Then
                ' Authorize condition code
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                ''To handle the bussiness Layer validations.
                strRetVal = objBL.VerifyExistingUser(strXml, struniqueid)
                ' A "0" from VerifyExistingUser returns at once with the validation text as the
                ' message, before any pending-record lookup.
                If strRetVal(0) = "0" Then
                    strerrmsg = strRetVal(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf strRetVal(0) = "0" Then
                    strerrmsg = strRetVal(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                Dim dsXML As New DataSet
                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strKeyVal)
                ' A pending record exists: the entity values are flagged as modified and given
                ' that record's creator and creation date. Because "-1" is also not "0", control
                ' continues into the copy path below.
                If StrLclRet(0) = "-1" Then
                    Dim dsUnAuth As New DataSet
                    dsUnAuth = objTDll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", "Y")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsUnAuth.Tables(0).Rows(0).Item("CrtdBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsUnAuth.Tables(0).Rows(0).Item("CrtdDt"))
                    dsUnAuth = Nothing
                End If

                ' Status "6" returns with P010 and the incoming data, with slot 0 left as "6".
                If StrLclRet(0) = "6" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                ElseIf StrLclRet(0) <> "0" Then
                    ' Slot 1 holds XML whose first cell is the stored screen XML, so it is parsed
                    ' twice. Both levels must have the columns named below, or the indexer throws.
                    dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ''IF QUERY EXCUTED SUCESSFULLY RETURN THE DATASET END
                    dsXML = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")

                    ds.Tables(0).Rows(0)("UsrID") = dsXML.Tables(0).Rows(0)("UsrID")
                    ds.Tables(0).Rows(0)("UsrName") = dsXML.Tables(0).Rows(0)("UsrName")
                    ds.Tables(0).Rows(0)("BrId") = dsXML.Tables(0).Rows(0)("BrId")
                    ds.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable") = dsXML.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable")
                    ds.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable") = dsXML.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable")
                    ds.Tables(0).Rows(0)("DefaultRoleId") = dsXML.Tables(0).Rows(0)("DefaultRoleId")
                    ds.Tables(0).Rows(0)("Lang") = dsXML.Tables(0).Rows(0)("Lang")
                    ds.Tables(0).Rows(0)("Blocked") = dsXML.Tables(0).Rows(0)("Blocked")
                    ds.Tables(0).Rows(0)("EmpId") = dsXML.Tables(0).Rows(0)("EmpId")
                    ds.Tables(0).Rows(0)("DEmpId") = dsXML.Tables(0).Rows(0)("DEmpId")
                    ' Slot 0 keeps the helper's status, for example "-1", and is returned as is.
                    ds.Tables(0).Rows(0)("KeyFields") = strKeyVal
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Else
                    ''IF NO RECORDS IN QUERY RETURN 0 EXECUTE SUCESSFULLY
                    If DsSel.Tables.Count > 0 Then
                        ' Reached only on status "0", meaning no pending record; the reply is then
                        ' built from a copy of DsSel.
                        dss = DsSel.Copy

                        ' The two role lists come from ObjDALComm for the user id read from the
                        ' request.
                        dss.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                        dss.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)

                        FnAssignToDS(dss, "DPrdTopLvl", "")
                        FnAssignToDS(dss, "DPrdGLHeadID", "")
                        FnAssignToDS(dss, "HDU_PK_ID", "")
                        dss.DataSetName = "DETAIL"
                        ' Columns.Add throws DuplicateNameException if KeyFields already exists in
                        ' the copied table.
                        dss.Tables(0).Columns.Add("KeyFields")
                        dss.Tables(0).Rows(0)("KeyFields") = strKeyVal
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        ''IF NO RECORDS IN QUERY RETURN 0 EXECUTE SUCESSFULLY
                        StrLclRet(0) = "-1"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg) ''' TO GET DEFAULT

                    End If
                End If
                Return StrLclRet
            ElseIf strmode = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                ' Any value placed here is replaced on success. On failure the method falls
                ' through without a Return and yields Nothing.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrLclRet(1))
                Dim strusrid As String
                strusrid = ds.Tables(0).Rows(0).Item("UsrID")
                ' The leave-block details for the requested user id are fetched and parsed before
                ' the status is tested.
                strParam = objdal.FnUsergetdataLeaveUser(struniqueid, strusrid)
                Dim dsusr As DataSet = objTDll.FnXMLToDS(strParam(1), "")
                ' Eight columns of the first returned row overwrite the request's row, including
                ' FromDate, ToDate, BlockStatus and Blocked.
                If strParam(0) = "-1" Then
                    ds.Tables(0).Rows(0)("UsrName") = dsusr.Tables(0).Rows(0)("UsrName")
                    ds.Tables(0).Rows(0)("EmpId") = dsusr.Tables(0).Rows(0)("EmpId")
                    ds.Tables(0).Rows(0)("BrId") = dsusr.Tables(0).Rows(0)("BrId")
                    ds.Tables(0).Rows(0)("DefaultRoleId") = dsusr.Tables(0).Rows(0)("DefaultRoleId")
                    ds.Tables(0).Rows(0)("FromDate") = dsusr.Tables(0).Rows(0)("FromDate")
                    ds.Tables(0).Rows(0)("ToDate") = dsusr.Tables(0).Rows(0)("ToDate")
                    ds.Tables(0).Rows(0)("BlockStatus") = dsusr.Tables(0).Rows(0)("BlockStatus")
                    ds.Tables(0).Rows(0)("Blocked") = dsusr.Tables(0).Rows(0)("Blocked")
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet
                End If
            ElseIf strmode = "G" Then
                ' The draft is looked up by HDU_PK_ID. When no row is found the branch has no
                ' Return and the function yields Nothing.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ' Copies by position, so draft columns must match ds columns in order and
                    ' number at least as many. With five columns in ds, draft columns 0 to 4 are
                    ' copied.
                    For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        ds.Tables(0).Rows(0)(i) = dsdraft.Tables(0).Rows(0)(i)
                    Next
                    ' Restores the key, since the positional copy may have overwritten it.
                    ds.Tables(0).Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "U" Then
                ' Fetches the pending record by HDU_PK_ID. Its first cell is parsed a second time,
                ' and the reply is built from that nested screen data.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                ' The integer -1 is converted implicitly to the string "-1", the success status.
                StrLclRet(0) = -1
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet
            ElseIf strmode = "H" Then
                ' For this branch the record key passed to the status-entity call is HDU_PK_ID
                ' instead of the user id.
                strScrMnVal = ds.Tables(0).Rows(0)("HDU_PK_ID")
                If DsSel.Tables.Count > 0 Then

                    dss = DsSel.Copy
                    FnAssignToDS(dss, "DPrdTopLvl", "")
                    FnAssignToDS(dss, "DPrdGLHeadID", "")
                    FnAssignToDS(dss, "HDU_PK_ID", "")
                    dss.DataSetName = "DETAIL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                    ' The connection is closed here and again by the Finally with the same key.
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                End If
            ElseIf strmode = "V" Then
                ' The flow matches the "Z" branch but validates with VerifyExistingApprovedUser,
                ' and it skips the pending-record lookup.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                ''To handle the bussiness Layer validations.
                strRetVal = objBL.VerifyExistingApprovedUser(strXml, struniqueid)
                ''To Verify whether existing approved user is in table or not.
                If strRetVal(0) = "0" Then
                    strerrmsg = strRetVal(1)
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy

                    dss.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                    dss.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)

                    FnAssignToDS(dss, "DPrdTopLvl", "")
                    FnAssignToDS(dss, "DPrdGLHeadID", "")
                    FnAssignToDS(dss, "HDU_PK_ID", "")
                    dss.DataSetName = "DETAIL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    ''IF NO RECORDS IN QUERY RETURN 0 EXECUTE SUCESSFULLY
                    StrLclRet(0) = "-1"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strKeyVal, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg) ''' TO GET DEFAULT

                End If
                Return StrLclRet
            End If
        Catch
            ' Rethrows without rollback, because no branch of this method begins a transaction.
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Uses its own DAComCon and a local key that shadows the field, so objtxn and the class-level
    ''' key are untouched.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim colEvParam() As Collection
        Dim objDelComp As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objDalCls As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim dsDtl As New DataSet
        Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
        Dim strmode, strScrMnVal, strDateTim As String
        Dim strBrnCode, strconn, strCrtdBy, strCrtdDt, strMnuid As String
        ' Starts as Nothing so the Catch has a defined key to roll back even if parsing fails
        ' before the key is built.
        Dim struniqueid As String = Nothing
        Try
            Dim StrRet As String()
            Dim MsgID As String
            ReDim StrRet(2)
            objXMLMsg.FuncGetXMLString(strXml, colEvParam, ds, strerrmsg, _ScrXmlSchema)
            '''To get the Screen,video,values,date and time and language locale id
            strmode = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evOprtnTag")
            strconn = objBbkConfig.GetCnStr
            strMnuid = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evLogDt")
            strBrnCode = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evBrId")
            strDateTim = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evDateTime")
            strscrId = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evScrId")
            struniqueid = strMnuid & strCrtdBy & strDateTim
            strlang = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evUsrBrwLang")
            ' The user id to delete for comes from the first row's UsrID column, via KeyField1.
            strScrMnVal = ds.Tables(0).Rows(0).Item(KeyField1)
            objDelComp.FuncCreateConnection(struniqueid, strconn)
            ' The transaction starts before deletion so that all pending records for this menu,
            ' user and branch are removed as one unit.
            objDelComp.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UdtRcCommitted)
            ''Transaction begins
            ''Delete function calling of DLL to check data exit or not in setup table.
            StrRet = objUnAuth.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strBrnCode)
            ''Return value checking for delete success message.
            If StrRet(0) = "-1" Then
                StrRet(0) = "-1"
                ''To get the common success message.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                ''Format and set the returning XML string from the function.
                StrRet(1) = objXMLMsg.FuncSetXMLString(colEvParam, ds, strerrmsg)
            Else
                ''Set the error return string
                StrRet(0) = "0"
                ''To get the common error message.
                strerrmsg = StrRet(1)
                ''Format and set the returning XML string from the function.
                StrRet(1) = objXMLMsg.FuncSetXMLString(colEvParam, ds, strerrmsg)
            End If
            ' Commits on both outcomes. On failure the helper's own slot 1 text becomes the error
            ' message and status "0" is returned.
            objDelComp.FuncCommitTransaction(struniqueid)
            Return StrRet
        Catch ex As Exception
            ' Only an exception rolls back here; a failed delete status does not.
            objDelComp.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objDelComp.FuncCloseConnection(struniqueid)
        End Try

    End Function

    ''Functions used for creating the dropdowns
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Parses the request only to build the key and event fields. ds is then replaced by the
        ' list DataSet for strPurpose and returned as XML.
        Dim struniqId As String
        Dim colEvParam() As Collection
        Dim strDateTim As String
        Try
            objXMLMsg.FuncGetXMLString(strxml, colEvParam, ds, strerrmsg, _ScrXmlSchema)
            mode = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evOprtnTag")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evLogDt")
            strDateTim = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evDateTime")
            strscrId = objWELNONOGEN.FnRtnEntColValue(colEvParam, "evScrId")
            struniqueid = strScreen & strCrtdBy & strDateTim
            ' The parsed request data is discarded; any later call parses its own request again.
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objTDll.FnDSToXML(ds)
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object. The result is the shared StrRet array
    ''' holding "-1" and the rebuilt XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        ' The first row's IsParent value chooses which of two fixed task names goes into
        ' evTASKNAME for the reply.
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
    ''' Adds a string column and sets it on row 0. It throws DuplicateNameException if the column
    ''' exists, IndexOutOfRangeException if the table has no rows, and NullReferenceException if
    ''' ItmVal is Nothing. ByRef is not needed, since only the object's contents change.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Turns address XML into attribute-form XML with audit and approval columns. It reads
    ''' struniqueid and strScreen from the fields, so it depends on a public method having set them
    ''' first.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsadd As New DataSet
            Dim Strout() As String
            Dim strXMLOut As String
            Dim dtAdds As New DataTable

            ReDim Strout(2)
            dsadd = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                Strout = objuna.FnChkApprv(struniqueid, strScreen)
                ' A "0" from the approval check stamps the row as approved by "Auto" with APPROVE
                ' "Y". Otherwise the row is left awaiting approval with SENDTOEDIT "Y".
                If Strout(0) = "0" Then
                    FnAssignToDSAdd(dsadd, "LSTAPPRVDBY", "Auto")
                    FnAssignToDSAdd(dsadd, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDSAdd(dsadd, "APPROVE", "Y")
                    FnAssignToDSAdd(dsadd, "REJECT", "N")
                    FnAssignToDSAdd(dsadd, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsadd, "APPROVE", "N")
                    FnAssignToDS(dsadd, "REJECT", "")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "Y")
                End If
                FnAssignToDSAdd(dsadd, "CRTDBY", AccessdBy)
                FnAssignToDSAdd(dsadd, "CRTDDT", AccessdDt)
            ElseIf Oprtn = "MC" Then
                ' Oprtn values other than "NC", "GC" and "MC" add no audit columns, only the three
                ' identifying ones below.
                FnAssignToDSAdd(dsadd, "LSTMODBY", AccessdBy)
                FnAssignToDSAdd(dsadd, "LSTMODDT", AccessdDt)
            End If
            ' Added for every operation, so strAddsXml must not already contain PURPOSE, ID or
            ' SUBID columns.
            FnAssignToDSAdd(dsadd, "PURPOSE", Purp)
            FnAssignToDSAdd(dsadd, "ID", KeyFldID)
            FnAssignToDSAdd(dsadd, "SUBID", SubID)
            strXMLOut = objTDll.FnXMLInAttrFrmt(dsadd)
            Return strXMLOut
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Has the same body and the same exceptions as FnAssignToDS; the two are interchangeable.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Replaces the content of the first element with TagName and returns the whole document. For
    ''' example, "&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;" with "b" and "2" gives
    ''' "&lt;a&gt;&lt;b&gt;2&lt;/b&gt;&lt;/a&gt;".
    ''' </summary>
    Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
        Dim xmlDoc As New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities named in the input.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(XMLStr)
        Dim newDocElement As XmlElement
        ' Item(0) is Nothing when the tag is absent, and the next line then throws
        ' NullReferenceException.
        newDocElement = xmlDoc.GetElementsByTagName(TagName).Item(0)
        ' The value is parsed as markup: "<c/>" becomes a child element, and malformed text throws
        ' XmlException.
        newDocElement.InnerXml = value
        SetTagValue = xmlDoc.InnerXml

    End Function
    ''' <summary>
    ''' Returns the inner XML of the first element named TagName, or "" when none exists. For
    ''' example, "&lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;b&gt;y&lt;/b&gt;&lt;/a&gt;" with "b" gives "x".
    ''' </summary>
    Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(Str)
        Dim XNodes As XmlNodeList
        XNodes = xmlDoc.GetElementsByTagName(TagName)
        If XNodes.Count > 0 Then
            Return XNodes.Item(0).InnerXml
        Else
            Return ""
        End If

    End Function

End Class
#End Region
End Namespace
