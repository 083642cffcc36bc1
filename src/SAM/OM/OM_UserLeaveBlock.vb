' Serves a screen that saves, fetches, approves, rejects and deletes a per-user record keyed by
' UsrID. The screen methods parse the request XML through objXMLMsg into the ds field and the
' ColnEntVar entity collection, then read context values such as menu, user, date-time and
' language. Most of them return a string array whose slot 0 is a status and whose slot 1 is the
' rebuilt screen XML with any appended message. Database work runs on an objtxn connection keyed
' by a string built from menu id, user id and date-time. In the save and delete paths, status "-1"
' commits, any other status rolls back, and Finally closes the connection. Most working values are
' class fields that each call overwrites, so state left by one call is visible to the next.
Imports System
Imports System.Data
Imports System.Xml

Imports WELNONOFRW

Imports WELNONO.SAM.BL
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.SAM.DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW

Namespace SAM.OM
Public Class OM_UserLeaveBlock

    ''' <summary>
    ''' Holds a WinNT provider path for the local machine, built once from Environment.MachineName
    ''' when the instance is created.
    ''' </summary>
    Private ReadOnly ServerName As Object = "WinNT://" & Environment.MachineName & ",computer"

    ''' <summary>
    ''' Supplies the applicable and available role lists for a user in FnFetchFrmDB's M and V paths;
    ''' ObjComm is a second instance of the same class.
    ''' </summary>
    Dim ObjDALComm As New WELNONO.SAM.DAL.ClsCommon

    ''' <summary>
    ''' Source of the connection string; every database path calls GetCnStr before opening a
    ''' connection.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objBL As New WELNONO.SAM.BL.clsBL_UserLeaveBlock

    Dim objdal As New WELNONO.DAL_SysAdmin.clsDAL_UserLeaveBlock
    Public Property ScrXmlCaption As String
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New FRW.TTDeveloper.StrManip

    Dim passval As String
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Entity values parsed from the request by FuncGetXMLString, read with FnRtnEntColValue,
    ''' changed with FnChngEntColValues and packed back by FuncSetXMLString, so anything set here
    ''' before rendering reaches the returned XML. FnDeleteFrmDB and FnRtnListItem use local
    ''' variables of the same name instead.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' ds holds the parsed screen record; the paths read and write row 0 of table 0, so the request
    ''' must yield at least one row there.
    ''' </summary>
    Dim ds As DataSet, dsreturn As DataSet
    Dim mode As String
    Dim Dsparam As New DataSet
    Dim Returnval As String
    Dim strFetch, strerrmsg As String

    Private _ScrXmlSchema As String
    Dim strconn As String
    ''' <summary>
    ''' Column that FnDeleteFrmDB reads from row 0 as the key of the records to remove.
    ''' </summary>
    Private ReadOnly KeyField1 As String = "UsrID"

    ''' <summary>
    ''' Shared result arrays: an upper bound of 2 gives three slots, with slot 0 the status and slot
    ''' 1 the rendered XML. Several paths replace them with arrays returned by callees.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strScreen As String, strscrId As String, StrLclRet(2) As String
    Dim strCrtdBy, strCrtdDt, strCrtdDtTime As String

    Dim struniqueid, strScrMnVal As String

    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' Connection and transaction manager whose calls are all keyed by a string, so create, begin,
    ''' commit or rollback and close must use the same key.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim strtxnflag As String
    Dim strScrChangXML, strPKID As String

    Dim StrMsgParam, strerrmsg1 As String
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim dsby As New DataSet, ds1 As New DataSet, dssupd As New DataSet
    Dim strscreenxml, strMsgID As String
    Dim dsdraft As New DataSet

    Dim dss As New DataSet, dssnew As New DataSet, colparam As Collection
    Dim DsSel As New DataSet, strlang As String
    Dim dsnew As New DataSet
    Dim dt As New DataTable
    Dim objadd As New DAL_Address

    Dim ObjComm As New WELNONO.SAM.DAL.ClsCommon
    Dim ObjADS As New FRW.TTDirectoryServices.TTDirectoryServicesComponent
    ''' <summary>
    ''' Renders the opening screen by parsing the request into a local DataSet, putting the caller's
    ''' evBrId into KeyFields of row 0 and returning status "-1" with the rebuilt XML. No database
    ''' is touched, and the parsed schema must contain a KeyFields column.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()
        Try
            Dim dsInit As New DataSet

            Dim strState As String, strError(2) As String

            dsInit.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInit, strerrmsg, ScrXmlSchema)

            '1. Bind the Default Values...
            strState = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsInit.Tables(0).Rows(0)("KeyFields") = strState
            strError(0) = "-1"
            strError(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInit, strerrmsg)
            Return strError
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to evOprtnTag and appends a resource message in the user's
    ''' browser language. NC/GC insert directly; MC validates and then either updates or goes
    ''' through objuna's unauthorised-record calls; NF/GF store a draft; R rejects and A approves. A
    ''' tag that matches none of these falls out of the If chain, and the function returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try

            Dim strLclDtTime, strBrID As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLclDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strconn = objBbkConfig.GetCnStr

            ' HDU_PK_ID and UsrID must be columns of the parsed record. UsrID becomes strScrMnVal,
            ' the key passed to the draft and unauthorised-record calls.
            strPKID = ds.Tables(0).Rows(0)("HDU_PK_ID")

            ' Joins menu id, user id and date-time without separators to form the objtxn key:
            ' "LB01", "ADM" and "123456" give "LB01ADM123456". The Catch and Finally blocks roll
            ' back and close by this same field.
            struniqueid = strScreen & strCrtdBy & strLclDtTime

            strScrMnVal = ds.Tables(0).Rows(0)("UsrID")

            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            passval = objTDll.FnDSToXML(ds)
            ' The connection is opened before the tag is tested, so Finally has a connection to
            ' close even for an unmatched tag.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' No FuncBeginTransaction is called in this branch. The insert result alone decides
            ' the outcome: "-1" commits with P020 and status "-1", and anything else rolls back
            ' with P006 and status "0".
            If mode = "NC" Or mode = "GC" Then

                strconn = objBbkConfig.GetCnStr

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' The record XML is captured first. The request is then parsed again, so ds and
                ' ColnEntVar start from the incoming values for both the insert and the final
                ' rendering.
                Dim strLeaveXml As String = objTDll.FnDSToXML(ds)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)

                StrLclRet = objdal.FuncInsertLeaveBlock(strLeaveXml, struniqueid, ds, strCrtdBy, strCrtdDtTime)

                If StrLclRet(0) = "-1" Then

                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(struniqueid)

                Else
                    StrRet(0) = "0"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(struniqueid)

                End If

                'to be called in all FnSetToDB methods
                strScrChangXML = objTDll.FnDSToXML(ds)

                'to be called in all FnSetToDB methods
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrRet

            ElseIf mode = "MC" Then
                strconn = objBbkConfig.GetCnStr

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' --- Business Level Validation Block -- 
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Validation runs before any transaction is begun. On "0", StrLclRet(1) holds the
                ' error text, which is rendered into the screen XML and returned with status "0".
                StrLclRet = objBL.VerifyFields(strXml, struniqueid)

                If StrLclRet(0) = "0" Then

                    strerrmsg = StrLclRet(1)

                    ' for error display
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    StrLclRet(0) = "0"

                    Return StrLclRet

                End If

                ' The transaction begins only after validation passes, so the early return above
                ' has nothing to roll back; Finally still closes the connection.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadAhead)
                strtxnflag = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                If StrLclRet(0) = "0" Then

                    Dim allowover As String = "N", localapply As String = "N"

                    ' The audit columns go on a copy because FnAssignToDS adds new columns, and
                    ' Columns.Add throws on a duplicate name; ds stays as parsed for rendering.
                    dsby = ds.Copy()

                    ' Assign Last Modified By
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncUpdateLeaveBlock(struniqueid, dsby)
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)

                    Dim localapply As String = "Y", allowover As String = "Y"

                    ' The lookup result replaces the shared StrRet array. "0" leads to a new
                    ' unauthorised record; any other value updates the existing one.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrID)

                    If StrRet(0) = "0" Then

                        'Insert the details into unauth table
                        dsby = ds.Copy()
                        ' Assign Last Modified By
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrID, "", strCrtdBy, strCrtdDt, strscreenxml)

                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strBrID, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If

                ' If the update, insert or unauthorised-record update returns "-1", P001 is
                ' appended. Anything else appends E001 under type ERROR and keeps the callee's
                ' status, which then causes a rollback below.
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
                If StrLclRet(0) = "-1" Then objtxn.FuncCommitTransaction(struniqueid) Else objtxn.FuncRollbackTransaction(struniqueid)

                Return StrLclRet

            ElseIf mode = "NF" Or mode = "GF" Then

                strconn = objBbkConfig.GetCnStr

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadAhead)

                strtxnflag = "Y"

                strscreenxml = objTDll.FnDSToXML(ds)

                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strBrID, "", strscreenxml, strCrtdBy, strCrtdDt)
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

            ElseIf mode = "R" Then


                strconn = objBbkConfig.GetCnStr

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadAhead)

                strtxnflag = "Y"
                ' Rejection needs only screen, key and branch. "-1" gives P004 and a commit;
                ' anything else gives E001 and a rollback.
                StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strBrID)
                Dim Reject, Approv As String
                Reject = "R"
                Approv = "N"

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
                strconn = objBbkConfig.GetCnStr

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadAhead)

                strtxnflag = "Y"
                Dim i As Integer
                ' A FnApprove result of "1" carries the queued change in slot 1: row 0, column 0
                ' holds the record XML, and the further columns hold values to add to that record.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strBrID, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")

                    ' ds becomes the approved record, so the reply shows it rather than the
                    ' request's values.
                    ds = ds1.Copy()
                    ' Starts at 1 to skip the embedded XML in column 0. With three columns,
                    ' columns 1 and 2 are added to ds by name with row 0's values; a name ds
                    ' already has makes FnAssignToDS throw.
                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i))
                    Next
                    Dim AprRej As String, AprOrNot As String
                    AprRej = "N"
                    AprOrNot = "Y"
                    ' Only this update's result sets the message: "-1" gives P003, and anything
                    ' else gives Err014.
                    StrLclRet = objdal.FuncUpdateLeaveBlock(struniqueid, ds)

                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strBrID)

                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "Err014"
                    End If
                Else
                    ' Maps the other FnApprove codes to messages. "2" is turned into "-1", so it
                    ' commits with P003; "3", "4" and "5" keep their codes and roll back. An
                    ' unlisted code leaves strMsgID holding whatever the field already held.
                    If StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"

                    ElseIf StrLclRet(0) = "3" Then    'Record in approved status
                        strMsgID = "P007"

                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "Prc008"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"  ' Record already approved
                    End If
                End If

                ' As in the other branches, the text is read in the language of evUsrBrwLang.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                If StrLclRet(0) = "-1" Then objtxn.FuncCommitTransaction(struniqueid) Else objtxn.FuncRollbackTransaction(struniqueid)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If

        Catch
            ' Any exception rolls back under the current key and is rethrown, after which Finally
            ' closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

    ''' <summary>
    ''' Loads data by evOprtnTag. M, V and H may render a copy of DsSel; N fills in user details; G
    ''' restores a draft; U shows a stored unauthorised record. No transaction is begun. A tag with
    ''' no branch, or an N, G or H path whose condition fails, ends without a Return and yields
    ''' Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Try
            Dim purp As String, strlastmod As String
            Dim strLoc As String
            colparam = New Collection
            Dim StrCustID As String

            Dim StrLclRetval(3) As String
            Dim StrRet1(2) As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)

            purp = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables(0).Rows(0)("HDU_PK_ID")

            strconn = objBbkConfig.GetCnStr

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlastmod = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLoc = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            struniqueid = strScreen & strCrtdBy & strlastmod
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Initialises objuna before any of its lookups in this method.
            objuna.FuncInitComp()

            strScrMnVal = ds.Tables(0).Rows(0)("UsrID")

            If purp = "M" Then

                '--- Business Level Validation Block -- 
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                StrLclRetval = objBL.VerifyExistingUser(strXml, struniqueid)

                ' A "0" from VerifyExistingUser ends the call, returning its text as the message
                ' with status "0".
                If StrLclRetval(0) = "0" Then
                    strerrmsg = StrLclRetval(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Return StrLclRet

                End If

                If StrLclRetval(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Else
                    Dim dsfchenty As New DataSet

                    ' Looks up a pending change for this user. "-1" first marks the entity as
                    ' modified using the pending record's CrtdBy and CrtdDt, then, like every code
                    ' except "0" and "6", loads that record into ds. "6" only adds P010; "0" falls
                    ' through to DsSel or to the record as received.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strLoc)

                    If StrLclRet(0) = "-1" Then
                        Dim dsSEd As New DataSet
                        dsSEd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", "Y")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSEd.Tables(0).Rows(0)("CrtdBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSEd.Tables(0).Rows(0)("CrtdDt"))
                        dsSEd = Nothing
                    End If
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    ElseIf StrLclRet(0) <> "0" Then
                        ' The record XML sits in row 0, column 0 of an outer DataSet. Only the
                        ' listed fields are copied, so the other columns of ds keep the request's
                        ' values.
                        dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                        dsfchenty = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")

                        ds.Tables(0).Rows(0)("UsrID") = dsfchenty.Tables(0).Rows(0)("UsrID")

                        ds.Tables(0).Rows(0)("UsrName") = dsfchenty.Tables(0).Rows(0)("UsrName")
                        ds.Tables(0).Rows(0)("BrId") = dsfchenty.Tables(0).Rows(0)("BrId")
                        ds.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable") = dsfchenty.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable")
                        ds.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable") = dsfchenty.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable")
                        ds.Tables(0).Rows(0)("DefaultRoleId") = dsfchenty.Tables(0).Rows(0)("DefaultRoleId")
                        ds.Tables(0).Rows(0)("Lang") = dsfchenty.Tables(0).Rows(0)("Lang")
                        ds.Tables(0).Rows(0)("Blocked") = dsfchenty.Tables(0).Rows(0)("Blocked")
                        ds.Tables(0).Rows(0)("EmpId") = dsfchenty.Tables(0).Rows(0)("EmpId")
                        ds.Tables(0).Rows(0)("DEmpId") = dsfchenty.Tables(0).Rows(0)("DEmpId")

                        ds.Tables(0).Rows(0)("KeyFields") = strLoc
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else

                        ' DsSel is rendered only when it holds a table. Its copy gets fresh role
                        ' lists for strScrMnVal, plus empty DPrdTopLvl, DPrdGLHeadID and HDU_PK_ID
                        ' columns and a KeyFields column, all added with Columns.Add, so DsSel
                        ' must not already have those names.
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy()

                            dss.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                            dss.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
                            FnAssignToDS(dss, "DPrdTopLvl", "")
                            FnAssignToDS(dss, "DPrdGLHeadID", "")
                            FnAssignToDS(dss, "HDU_PK_ID", "")
                            dss.DataSetName = "DETAIL"
                            dss.Tables(0).Columns.Add("KeyFields")
                            dss.Tables(0).Rows(0)("KeyFields") = strLoc

                            ' FnReturnRecStatusEnt receives ColnEntVar before rendering, so the
                            ' status values it sets are carried in the returned XML.
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                            StrLclRet(0) = "-1"

                        Else
                            StrLclRet(0) = "-1"

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        End If

                    End If

                End If

                ' Slot 0 carries the lookup's own code on the copied-record and "6" paths; for
                ' example, "6" is returned as "6".
                Return StrLclRet

            ElseIf purp = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrLclRet(1))

                Dim StrArr() As String
                Dim dsnewem As DataSet


                StrCustID = ds.Tables(0).Rows(0)("UsrID")

                ' The returned XML is parsed before its status is tested. Only on "-1" are
                ' UsrName, EmpId, BrId and DefaultRoleId copied into ds and returned.
                StrArr = objdal.FnUsergetdata(struniqueid, StrCustID)
                dsnewem = objTDll.FnXMLToDS(StrArr(1), "")

                If StrArr(0) = "-1" Then
                    ds.Tables(0).Rows(0)("UsrName") = dsnewem.Tables(0).Rows(0)("UsrName")
                    ds.Tables(0).Rows(0)("EmpId") = dsnewem.Tables(0).Rows(0)("EmpId")
                    ds.Tables(0).Rows(0)("BrId") = dsnewem.Tables(0).Rows(0)("BrId")
                    ds.Tables(0).Rows(0)("DefaultRoleId") = dsnewem.Tables(0).Rows(0)("DefaultRoleId")


                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrRet
                End If

            ElseIf purp = "G" Then

                ' Fetches the draft by HDU_PK_ID; when a draft is found, its row 0, column 0 holds
                ' the saved record XML.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then

                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")

                    ' Copies by position, so the draft must have at least as many columns as ds,
                    ' in the same order. HDU_PK_ID is then restored so the reply keeps the
                    ' requested key.
                    For i As Integer = 0 To (ds.Tables(0).Columns.Count - 1)
                        ds.Tables(0).Rows(0)(i) = dsdraft.Tables(0).Rows(0)(i)
                    Next

                    ds.Tables(0).Rows(0)("HDU_PK_ID") = strPKID

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Return StrLclRet

                End If
            ElseIf purp = "U" Then

                ' Renders the stored record dsnew rather than ds; the integer -1 becomes the
                ' string "-1" when assigned.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")
                StrLclRet(0) = -1
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet

            ElseIf purp = "H" Then
                'Tab Selection
                strScrMnVal = ds.Tables(0).Rows(0)("HDU_PK_ID")

                ' For this tab, strScrMnVal was just taken from HDU_PK_ID, so the status lookup
                ' uses that key. The DsSel copy gets no role lists and no KeyFields column here.
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy()

                    FnAssignToDS(dss, "DPrdTopLvl", "")
                    FnAssignToDS(dss, "DPrdGLHeadID", "")
                    FnAssignToDS(dss, "HDU_PK_ID", "")

                    dss.DataSetName = "DETAIL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCloseConnection(struniqueid)

                    Return StrLclRet

                End If
            ElseIf purp = "V" Then
                '--- Business Level Validation Block -- 
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption

                ' Follows the same shape as the M path, but uses VerifyExistingApprovedUser and
                ' skips the unauthorised-record lookup. A failure still records status entities
                ' before returning "0".
                StrLclRetval = objBL.VerifyExistingApprovedUser(strXml, struniqueid)

                If StrLclRetval(0) = "0" Then
                    strerrmsg = StrLclRetval(1)

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")

                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else

                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy()
                        dss.Tables(0).Rows(0)("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                        dss.Tables(0).Rows(0)("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
                        FnAssignToDS(dss, "DPrdTopLvl", "")
                        FnAssignToDS(dss, "DPrdGLHeadID", "")
                        FnAssignToDS(dss, "HDU_PK_ID", "")

                        dss.DataSetName = "DETAIL"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        StrLclRet(0) = "-1"

                    Else
                        StrLclRet(0) = "-1"

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, purp, strLoc, "N", "N")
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
    ''' <summary>
    ''' Removes the unauthorised records for the UsrID key within its own transaction. It uses local
    ''' helper instances and a local key struniqueid1, built the same way as struniqueid, rather
    ''' than the shared objtxn.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim StrKeyIDXml As String
        Dim ColnEntVar() As Collection

        Dim strconn As String
        Dim StrArr(2) As String
        Dim dsun As New DataSet
        Dim objunas As New FRW.TTUnAuthorized.TTUnAuthorized
        Dim objtx As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objT As New DAL_WELNONO.clsWELNONO
        Dim strbrid, strScreen, strloginid, struniqueid1, strlasmodi, purpose, strrefid As String
        Dim strScrMnVal, strlang1 As String
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)

            purpose = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strloginid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strlang1 = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strlasmodi = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            struniqueid1 = strScreen & strloginid & strlasmodi


            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strScrMnVal = ds.Tables(0).Rows(0)(KeyField1)

            objtx.FuncCreateConnection(struniqueid1, strconn)
            objtx.FuncBeginTransaction(struniqueid1, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadAhead)

            StrArr = objunas.FnDelUnAuthRecs(struniqueid1, strScreen, strScrMnVal, strbrid)

            If StrArr(0) = "-1" Then

                StrArr(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

            Else

                StrArr(0) = "0"
                strerrmsg = StrArr(1)
                StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

            End If
            ' Only "-1" commits; any other result rolls back. On a result other than "-1", the
            ' callee's text in StrArr(1) becomes the message and status "0" is returned.
            If StrArr(0) = "-1" Then objtx.FuncCommitTransaction(struniqueid1) Else objtx.FuncRollbackTransaction(struniqueid1)

            Return StrArr

        Catch ex As Exception
            objtx.FuncRollbackTransaction(struniqueid1)
            Throw
        Finally
            objtx.FuncCloseConnection(struniqueid1)
        End Try

    End Function
    ''' <summary>
    ''' Returns XML for a list selected by strPurpose. The request supplies only the key parts, ds
    ''' is replaced by the list result, and objtxn opens no connection here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim strDtTime As String
        Dim ColnEntVar() As Collection
        Try
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            struniqueid = strScreen & strCrtdBy & strDtTime
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objTDll.FnDSToXML(ds)

        Catch
            Throw
        End Try
    End Function
#Region "UI EVENT"
    ''' <summary>
    ''' Sets evTASKNAME from row 0's IsParent: "TopLevel D" when it equals True and "TopLevelEn"
    ''' otherwise. Returns status "-1" with the rebuilt XML; since no return type is declared, the
    ''' array goes back as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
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

    ''' <summary>
    ''' Adds a String column named ItmName to table 0 and sets its value in row 0. It throws when
    ''' the column already exists, when table 0 has no row, or when ItmVal is Nothing; the Catch
    ''' only rethrows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = (ItmVal.ToString)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds attribute-format XML for extra details. NC/GC add approval columns: auto-approved
    ''' with APPROVE "Y" when FnChkApprv returns "0", otherwise blank approver, APPROVE "N" and
    ''' SENDTOEDIT "Y", plus creator fields. MC adds last-modified fields, and every call adds
    ''' PURPOSE, ID and SUBID. FnChkApprv reads the struniqueid and strScreen fields, so a call that
    ''' sets them must run first.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAdds As New DataSet
            Dim StrLclRet(2) As String, dtAddDet As New DataTable
            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then

                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then
                    'Assign Last Approved By
                    FnAssignToDSAdd(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDSAdd(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDSAdd(dsAdds, "APPROVE", "Y")
                    FnAssignToDSAdd(dsAdds, "REJECT", "N")
                    FnAssignToDSAdd(dsAdds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAdds, "APPROVE", "N")
                    FnAssignToDS(dsAdds, "REJECT", "")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y")
                End If
                ' Assign Created Date Time
                FnAssignToDSAdd(dsAdds, "CRTDBY", AccessdBy)
                FnAssignToDSAdd(dsAdds, "CRTDDT", AccessdDt)

            ElseIf Oprtn = "MC" Then
                ' Assign Last Modified Date Time
                FnAssignToDSAdd(dsAdds, "LSTMODBY", AccessdBy)
                FnAssignToDSAdd(dsAdds, "LSTMODDT", AccessdDt)
            End If
            'Assign User Screen & Mode 
            FnAssignToDSAdd(dsAdds, "PURPOSE", Purp)
            FnAssignToDSAdd(dsAdds, "ID", KeyFldID)
            FnAssignToDSAdd(dsAdds, "SUBID", SubID)

            Return objTDll.FnXMLInAttrFrmt(dsAdds)

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Behaves like FnAssignToDS, with the same duplicate-name and empty-table rules.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = (ItmVal.ToString)
        Catch ex As Exception
            Throw
        End Try
    End Function

    'CHANGE THE GIVEN TAG IN THE GIVEN XML STRING TO A GIVEN VALUE

    Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
        ' Replaces the content of the first element named TagName, parsing value as markup:
        ' "<a><b>1</b></a>" with "b" and "2" gives "<a><b>2</b></a>". A missing tag leaves el as
        ' Nothing, and the assignment then throws NullReferenceException.
        Dim Xmldoc As New XmlDocument
        Xmldoc.LoadXml(XMLStr)
        Dim el As XmlElement
        el = Xmldoc.GetElementsByTagName(TagName).Item(0)
        el.InnerXml = value
        Return Xmldoc.InnerXml
    End Function

    ''' <summary>
    ''' Returns the inner XML of the first element named TagName:
    ''' "&lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;/a&gt;" with "b" gives "x". With no match it returns an
    ''' empty string; malformed input makes LoadXml throw.
    ''' </summary>
    Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Dim Xmldoc As New XmlDocument
        Xmldoc.LoadXml(Str)
        Dim xmlList As XmlNodeList
        xmlList = Xmldoc.GetElementsByTagName(TagName)
        If xmlList.Count > 0 Then
            Return xmlList(0).InnerXml
        End If
        Return ""
    End Function
End Class
End Namespace
