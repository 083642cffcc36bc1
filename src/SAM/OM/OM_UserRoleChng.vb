#Region "namespaces"
Imports WELNONO.SAM.DAL
Imports System.Data
Imports WELNONO.SAM.BL
Imports TTDataAccess.FRW.TTDataAccess
Imports System
Imports System.Xml
#End Region
Namespace SAM.OM
Partial Public Class OM_UserRoleChng

    Private ReadOnly ServerName As Object = "WinNT://" & Environment.MachineName & ",computer"
    ' ''ADSI Declarations
    Dim ObjDALComm As New ClsCommon
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New BL_UserRoleChng
    Dim objdal As New DAL_UserRoleChng
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim passval As String
    ''' <summary>
    ''' Entity-variable collections that FuncGetXMLString fills from the incoming XML and
    ''' FuncSetXMLString writes back into the response. Because this is a shared field, FnInitPage,
    ''' FnSetToDB, FnFetchFrmDB and FnCallFrmUIEvent each reload it from their own input before use.
    ''' FnDeleteFrmDB and FnRtnListItem parse into local arrays instead.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' ds holds the detail record parsed from the request. The code treats row 0 of table 0 as the
    ''' single record being edited. Each entry point overwrites it. The "A" approval path replaces
    ''' it with the pending record, and FnRtnListItem replaces it with list data.
    ''' </summary>
    Dim ds, dsreturn As DataSet
    Dim mode As String
    Dim Dsparam As New DataSet
    Dim Returnval As String
    Dim strFetch As String
    Dim strerrmsg As String

#Region "Screen Desc Xml"
    ''' <summary>
    ''' Schema text passed to every FuncGetXMLString call in this class. It is also copied onto
    ''' objBL and objdal before their verify and write calls.
    ''' </summary>
    Private _ScrXmlSchema As String

Public Property ScrXmlSchema As String
        Set(ByVal Value As String)
            _ScrXmlSchema = Value

        End Set
        Get

            Return _ScrXmlSchema
        End Get
    End Property
#End Region
    Private strconn As String
    ''' <summary>
    ''' Column that FnDeleteFrmDB reads the record key from.
    ''' </summary>
    Private ReadOnly KeyField1 As String = "UsrID"
    ''' <summary>
    ''' Declared with upper bound 2, so StrRet and StrLclRet have slots 0 to 2. Slot 0 carries a
    ''' status code ("-1" drives a commit) and slot 1 carries XML or a message.
    ''' </summary>
    Dim StrRet(2), strScreen, strscrId As String
    Dim StrLclRet(2), strCrtdBy, strCrtdDt, struniqueid, strScrMnVal As String
    Dim tranmode1, tranmode2 As Boolean
    Dim objtxn As New DAComCon
    ''' <summary>
    ''' Set to "Y" in each FnSetToDB branch at the point where a transaction has been opened.
    ''' </summary>
    Dim strtxnflag As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Value of HDU_PK_ID from the request row. It is the key for deleting a draft after a "GC"
    ''' save and for the "G" and "U" fetches in FnFetchFrmDB.
    ''' </summary>
    Dim strPKID As String

    '''''Dratf Unauth declation
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim dsby As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim strscreenxml As String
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
    Dim ObjComm As New WELNONO.SAM.DAL.ClsCommon
    Dim ObjADS As New WELNONOFRW.FRW.TTDirectoryServices.TTDirectoryServicesComponent()
    Dim _ScrXmlCaption As String

#Region "ScrXmlCaption Property"


    ''' <summary>
    ''' Caption text handed to objBL alongside ScrXmlSchema before each verification call.
    ''' </summary>
    Public Property ScrXmlCaption As String
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
        Get
            Return _ScrXmlCaption
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Parses the request into a dataset named "DETAIL" and stamps the caller's branch id into
    ''' KeyFields of the first row. It returns status "-1" with the re-serialized XML. For example,
    ''' evBrId "101" produces KeyFields "101" in the response. The parsed table must already have a
    ''' KeyFields column and at least one row, or the assignment throws and the exception is
    ''' rethrown unchanged.
    ''' </summary>
    Function FnInitPage(ByVal strXml As String) As String()
        Try
            Dim dsInitPage As New DataSet
            Dim StrKeyValue As String
            Dim strBrId As String
            ' The same name FnFetchFrmDB gives the datasets it builds for the response.
            dsInitPage.DataSetName = "DETAIL"
            Dim strRetval(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInitPage, strerrmsg, _ScrXmlSchema)
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsInitPage.Tables(0).Rows(0).Item("KeyFields") = strBrId
            strRetval(0) = "-1"
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInitPage, strerrmsg)
            Return strRetval
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Dispatches on the evOprtnTag entity value. Inside each branch, the key struniqueid is passed
    ''' to objtxn to open the connection, begin a read-committed transaction, and then commit when
    ''' slot 0 of StrLclRet is "-1" or roll back otherwise. allowoverride is passed unchanged to the
    ''' user insert and update calls. The Finally block closes the connection on every exit,
    ''' including validation failures that return before any transaction starts. An exception rolls
    ''' back and is rethrown. A tag that matches no branch returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strScrBrId As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Dim strTime As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strconn = objBbkConfig.GetCnStr
            strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
            ' Key built by concatenation, for example menu "MNU01", user "u1" and time "1030" give
            ' "MNU01u11030". The same key is passed to objtxn and to every verify, draft,
            ' unauthorized-record and DAL call in this method.
            struniqueid = strScreen & strCrtdBy & strTime
            ' UsrID of the request row. It is the record key given to the unauthorized-record and
            ' draft calls.
            strScrMnVal = ds.Tables(0).Rows(0).Item("UsrID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            passval = objTDll.FnDSToXML(ds)
            objdal.ScrXmlSchema = _ScrXmlSchema
            ' "NC" and "GC" share one path: VerifyNewUser, then VerifyFields, then an insert. The
            ' connection is opened first, but the transaction only begins after both checks pass.
            ' A rejected request therefore only has its connection closed by Finally.
            If mode = "NC" Or mode = "GC" Then
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                ' A "0" in slot 0 means the check failed. Slot 1 holds the message, which is
                ' embedded in the response XML and returned with status "0".
                Dim strVerify() As String = objBL.VerifyNewUser(strXml, struniqueid)
                If strVerify(0) = "0" Then
                    strerrmsg = strVerify(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If


                strVerify = objBL.VerifyFields(strXml, struniqueid)
                If strVerify(0) = "0" Then
                    strerrmsg = strVerify(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                strtxnflag = "Y"

                ' The FnChkApprv result chooses how the row is written. On "0", the insert uses a
                ' copy carrying LstApprvdDt set to the login date and LstApprvdBy set to "AUTO",
                ' and no unauthorized entry is made. On any other status, ds is inserted as
                ' received and its XML is also recorded through FnInsertUnAuth.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                If StrLclRet(0) = "0" Then
                    ' Extra columns go onto a copy so ds keeps only the columns that came in with
                    ' the request.
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                    Dim history As String = FnIsHistory(struniqueid, strscrId, strScreen)
                    ' The transaction starts here, after FnIsHistory has produced the history
                    ' flag, so only the insert and the calls after it run inside it.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrLclRet = objdal.FuncUserInsert(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), history, allowoverride)
                    Dim strUsrId As String = ds.Tables(0).Rows(0).Item("UsrId")
                    Dim strUsrName As String = ds.Tables(0).Rows(0).Item("UsrName")
                    strScrMnVal = strUsrId
                Else
                    Dim history As String = FnIsHistory(struniqueid, strscrId, strScreen)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrLclRet = objdal.FuncUserInsert(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), history, allowoverride)
                    Dim strUsrId As String = ds.Tables(0).Rows(0).Item("UsrId")
                    Dim strUsrName As String = ds.Tables(0).Rows(0).Item("UsrName")
                    strScrMnVal = strUsrId
                    strScrChangXML = objTDll.FnDSToXML(ds)
                    ' The FnInsertUnAuth result lands in StrRet. The commit decision below depends
                    ' only on the insert result held in StrLclRet.
                    StrRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strScrBrId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                End If
                If mode = "GC" Then
                    ' For "GC", the draft whose id came in HDU_PK_ID is deleted after the insert.
                    ' Its result also goes to StrRet and does not affect the commit.
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If
                ' Slot 1 returned from this branch is whatever FuncUserInsert produced. It is not
                ' wrapped through FuncSetXMLString as in the other branches.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                    StrLclRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet

                ''''Modification Condition

            ElseIf mode = "MC" Then

                ' "MC" runs only VerifyFields. Unlike the insert path, the transaction begins
                ' before the approval check, so FnChkApprv and everything after it run inside it.
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objBL.VerifyFields(strXml, struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    Return StrLclRet

                End If

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                ' On "0" from FnChkApprv, the user row is updated directly with LSTMODDT and
                ' LSTMODBY on a copy, passing "N" for both trailing flags. On any other status,
                ' both flags are "Y" and the work depends on what FnFetchFrmUnAuth reports for
                ' this user and branch.
                If StrLclRet(0) = "0" Then
                    Dim history As String = "N"

                    Dim nw As String = "N"

                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, history, nw)
                Else
                    Dim history As String = "Y"

                    Dim nw As String = "Y"
                    ' The screen XML is captured from ds before the modification columns are added
                    ' to the copy. The unauthorized entry therefore stores the request as
                    ' received.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strScrBrId)
                    ' On "0", the user row is updated and, only if that succeeds, a new
                    ' unauthorized entry is inserted. On any other status, the existing
                    ' unauthorized entry is updated and the user row is left untouched. Both
                    ' trailing flags are "Y" in this call, so their argument order makes no
                    ' difference.
                    If StrRet(0) = "0" Then

                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, nw, history) ''First Time
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strScrBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                        End If

                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strScrBrId, "", strscreenxml, strCrtdBy, strCrtdDt)

                    End If
                End If

                ' The result message is looked up by code in the user's browser language and
                ' appended to strerrmsg: P001 when slot 0 is "-1", E001 otherwise. Slot 1 ends up
                ' holding the serialized response with that message inside.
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
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrLclRet

            ElseIf mode = "NF" Or mode = "GF" Then

                ' "NF" and "GF" skip all verification. The request XML is stored as a draft keyed
                ' by UsrID and branch, and the user table is not written.
                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strScrBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    ' P005 on success and Err001 on failure. Slot 0 alone decides commit or
                    ' rollback.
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
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' The rejection is recorded first. Only when FnReject returns "-1" is the user row
                ' updated, with history flag "R" and the other flag "N". A failed reject leaves
                ' slot 0 non-"-1", so the transaction rolls back.
                StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strScrBrId)

                Dim history As String = "R"

                Dim nw As String = "N"

                If StrLclRet(0) = "-1" Then
                    StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, history, nw)
                End If

                If StrLclRet(0) = "-1" Then
                    ' P004 reports a completed reject and E001 reports a failure from either step.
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
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnApprove reports an outcome code in slot 0. Only "1" comes with data in slot 1
                ' that this method then writes to the user table.
                StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strScrBrId, strCrtdBy, strCrtdDt)


                If StrLclRet(0) = "1" Then
                    ' The approval payload is nested. Slot 1 parses to a table whose row 0, column
                    ' 0 holds the pending record's own XML, which becomes the new ds. The
                    ' remaining columns hold extra values for that record.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                    ds = ds1.Copy
                    ' The loop starts at 1 to skip the column holding the record XML. For example,
                    ' an outer table with three columns adds columns 1 and 2 to ds under their own
                    ' names with their row-0 values. A name already present in ds makes
                    ' Columns.Add throw, which rolls the whole approval back.
                    For introw As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(introw).ToString, dssupd.Tables(0).Rows(0).Item(introw))
                    Next
                    Dim history As String = "N"
                    Dim nw As String = "Y"

                    StrLclRet = objdal.FuncUserUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, history, nw)

                    ' The unauthorized entry is deleted whatever the update returned. Its own
                    ' result is not examined.
                    objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strScrBrId)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"

                    Else

                        strMsgID = "Err014"
                    End If
                Else
                    ' Mapping of the other FnApprove codes. "2" reports P003 and is turned into
                    ' "-1", so it commits without writing the user row. "3" gives P007, "4" gives
                    ' Prc008 and "5" gives P008. Anything else gives Err014. All of these except
                    ' "2" leave slot 0 unchanged and roll back.
                    If StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"

                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"

                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "Prc008"

                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"

                    Else
                        strMsgID = "Err014"
                    End If
                End If
                ' Every approval message, including Err014, is appended with the type "Process".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' The response is built after the commit or rollback. On the "1" path, it carries
                ' the approved record rather than the request row.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            End If
        Catch

            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            ' Runs on every exit from FnSetToDB, including early returns and rethrown exceptions.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Loads the record to display according to evOprtnTag: "M", "N", "G", "U", "H" or "V". Each
    ''' branch returns slot 0 as status and slot 1 as the response XML. A connection keyed by
    ''' struniqueid is opened before branching and closed in Finally. Any other tag returns Nothing.
    ''' </summary>
    Function FnFetchFrmDB(ByVal strXml As String) As String()
        Try
            colparam = New Collection
            Dim strValidateRole() As String = New String(3) {}
            Dim strDcsn As String
            Dim strPurp As String
            Dim strAccessdBy, strAccessdDt As String
            Dim strTime As String
            Dim strBrId As String
            Dim dsStatus As DataSet
            Dim strStatus() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strDcsn = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            struniqueid = strScreen & strCrtdBy & strTime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' Initializes objuna before its lookups in the branches below.
            objuna.FuncInitComp()
            ' UsrID is the default lookup key. The "H" branch replaces it with HDU_PK_ID.
            strScrMnVal = ds.Tables(0).Rows(0).Item("UsrID")
            ' "M" requires VerifyExistingUser to pass. The displayed data then comes from one of
            ' three sources. A "6" from FnFetchFrmUnAuth returns the request row with message
            ' P010. Another non-"0" status copies fields from the pending unauthorized record. A
            ' "0" reads the live record through FuncUserSelect.
            If strDcsn = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema ' Read Xml Schema externally
                objBL.ScrXmlCaption = ScrXmlCaption
                strValidateRole = objBL.VerifyExistingUser(strXml, struniqueid)
                If strValidateRole(0) = "0" Then
                    strerrmsg = strValidateRole(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                If strValidateRole(0) = "0" Then

                    strerrmsg = strValidateRole(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                Dim historyds As New DataSet
                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)

                ' When the status lookup returns "-1", its SendToEdit, LstModBy and LstModDt
                ' values are written into the entity variables. This happens before the response
                ' is serialized, so every "M" outcome below carries them.
                strStatus = objdal.FuncGetUserStatus(struniqueid, strScrMnVal)
                If strStatus(0) = "-1" Then
                    dsStatus = New DataSet
                    dsStatus = objTDll.FnXMLToDS(strStatus(1))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0).Item("LstModDt"))
                    dsStatus = Nothing
                End If
                ' In the "6" case and the pending-record case, slot 0 keeps FnFetchFrmUnAuth's own
                ' code rather than being reset to "-1".
                If StrLclRet(0) = "6" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                ElseIf StrLclRet(0) <> "0" Then
                    ' The same nested form as the approval payload: the first cell of the outer
                    ' table holds the record XML.
                    dsreturn = objTDll.FnXMLToDS(StrLclRet(1))
                    historyds = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0))
                    ' Only the listed columns are copied from the pending record. Any other
                    ' columns keep the request values.
                    ds.Tables(0).Rows(0).Item("UsrID") = historyds.Tables(0).Rows(0).Item("UsrID")
                    ds.Tables(0).Rows(0).Item("UsrName") = historyds.Tables(0).Rows(0).Item("UsrName")
                    ds.Tables(0).Rows(0).Item("BrId") = historyds.Tables(0).Rows(0).Item("BrId")
                    ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = historyds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable")
                    ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = historyds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable")
                    ds.Tables(0).Rows(0).Item("DefaultRoleId") = historyds.Tables(0).Rows(0).Item("DefaultRoleId")
                    ds.Tables(0).Rows(0).Item("Lang") = historyds.Tables(0).Rows(0).Item("Lang")
                    ds.Tables(0).Rows(0).Item("Blocked") = historyds.Tables(0).Rows(0).Item("Blocked")
                    ds.Tables(0).Rows(0).Item("EmpId") = historyds.Tables(0).Rows(0).Item("EmpId")
                    ds.Tables(0).Rows(0).Item("DEmpId") = historyds.Tables(0).Rows(0).Item("DEmpId")
                    ' Branch id written into KeyFields, as FnInitPage does for a new page.
                    ds.Tables(0).Rows(0).Item("KeyFields") = strBrId
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Else
                    ' FuncUserSelect returns XML. A result that parses to no tables falls to the
                    ' else path, which answers with the request row and status "-1".
                    DsSel = objTDll.FnXMLToDS(objdal.FuncUserSelect(struniqueid, strScrMnVal))
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        ' The Applicable list is filled from FuncUserOthersGroups and the
                        ' Available list from FuncUserGroups, both keyed by UsrID.
                        dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                        dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
                        ' These three columns are added as blanks through FnAssignToDS. The
                        ' selected table must not already contain them, or Columns.Add throws.
                        FnAssignToDS(dss, "DPrdTopLvl", "")
                        FnAssignToDS(dss, "DPrdGLHeadID", "")
                        FnAssignToDS(dss, "HDU_PK_ID", "")
                        dss.DataSetName = "DETAIL"

                        dss.Tables(0).Columns.Add("KeyFields")
                        dss.Tables(0).Rows(0).Item("KeyFields") = strBrId
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "-1"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                End If
                Return StrLclRet
            ElseIf strDcsn = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema ' Read Xml Schema externally
                objBL.ScrXmlCaption = ScrXmlCaption
                strValidateRole = objBL.VerifyNewUser(strXml, struniqueid)
                If strValidateRole(0) = "0" Then
                    strerrmsg = strValidateRole(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                StrLclRet(0) = "-1"

                ds.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjComm.FuncUserGroups(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf strDcsn = "G" Then

                ' "G" restores a draft by the id from HDU_PK_ID. Slot 0 is whatever FnGetDraft
                ' returned. An empty outer table returns the request row unchanged.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                    ' Columns are copied by position, so the draft record must list at least as
                    ' many columns as ds and in the same order. HDU_PK_ID is then put back because
                    ' the positional copy overwrote it.
                    For intcols As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        ds.Tables(0).Rows(0).Item(intcols) = dsdraft.Tables(0).Rows(0).Item(intcols)
                    Next
                    ds.Tables(0).Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strDcsn = "U" Then

                ' "U" returns the stored unauthorized record itself, the inner XML in the first
                ' cell, in place of the request row.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1))
                dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                ' The integer -1 is converted to the string "-1" when stored in the String array.
                StrLclRet(0) = -1
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return StrLclRet

            ElseIf strDcsn = "H" Then
                ' "H" keys the history lookup by HDU_PK_ID instead of UsrID. Its role lists come
                ' from objdal rather than ObjDALComm.
                strScrMnVal = ds.Tables(0).Rows(0).Item("HDU_PK_ID")
                DsSel = objTDll.FnXMLToDS(objdal.FuncUserSelectFrmHistory(struniqueid, strScrMnVal))
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = objdal.FuncUserOthersGroups(struniqueid, strScrMnVal)
                    dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = objdal.FuncUserGroups(struniqueid, strScrMnVal)
                    FnAssignToDS(dss, "DPrdTopLvl", "")
                    FnAssignToDS(dss, "DPrdGLHeadID", "")
                    FnAssignToDS(dss, "HDU_PK_ID", "")
                    dss.DataSetName = "DETAIL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                Else
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strDcsn = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                ' "V" requires VerifyExistingApprovedUser to pass. It then builds the live-record
                ' view the same way as the "0" case of "M". The status entity is filled even when
                ' verification fails.
                strValidateRole = objBL.VerifyExistingApprovedUser(strXml, struniqueid)
                If strValidateRole(0) = "0" Then
                    strerrmsg = strValidateRole(1)
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                DsSel = objTDll.FnXMLToDS(objdal.FuncUserSelect(struniqueid, strScrMnVal))
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueApplicable") = ObjDALComm.FuncUserOthersGroups(struniqueid, strScrMnVal)
                    dss.Tables(0).Rows(0).Item("UsrRoleId_AssignValueAvailable") = ObjDALComm.FuncUserGroups(struniqueid, strScrMnVal)
                    FnAssignToDS(dss, "DPrdTopLvl", "")
                    FnAssignToDS(dss, "DPrdGLHeadID", "")
                    FnAssignToDS(dss, "HDU_PK_ID", "")
                    dss.DataSetName = "DETAIL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    StrLclRet(0) = "-1"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strDcsn, strBrId, "N", "N")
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

    ''' <summary>
    ''' Deletes a user inside its own connection object (logdettx) and parses into a local entity
    ''' array, so the shared ColnEntVar and objtxn are left untouched. The key comes from the UsrID
    ''' column, and the unique key follows the menu + user + time pattern used elsewhere.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim ColnEntVarDel() As Collection
        Dim strOprtnTag, strBrId, strKY As String
        Dim logdettx As New DAComCon
        Dim objcls As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim strdeptCode, strMdl, strUsrId, strTime As String
        Dim dsusr As New DataSet
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim strUniqueId, strId, strSubId As String
        Dim strConnStr, strMnuId, strLogDt As String
        Try
            Dim strRetval() As String = New String(2) {}


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVarDel, ds, strerrmsg, _ScrXmlSchema)
            strOprtnTag = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evOprtnTag")
            strConnStr = objBbkConfig.GetCnStr
            strMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evMnuId")
            strUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evUsrId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evLogDt")
            strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evBrId")
            strTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evDateTime")
            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evScrId")
            strUniqueId = strMnuId & strUsrId & strTime
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVarDel, "evUsrBrwLang")
            strKY = ds.Tables(0).Rows(0).Item(KeyField1)
            logdettx.FuncCreateConnection(strUniqueId, strConnStr)
            logdettx.FuncBeginTransaction(strUniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            objdal.ScrXmlSchema = ScrXmlSchema
            ' Pending unauthorized records for the user and branch are removed first. The user row
            ' is deleted only when that step returns "-1".
            strRetval = objUnAuth.FnDelUnAuthRecs(strUniqueId, strMnuId, strKY, strBrId)

            If strRetval(0) = "-1" Then
                objdal.FnDeleteUser(strUniqueId, strKY)
                strRetval(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVarDel, ds, strerrmsg)
            Else
                strRetval(0) = "0"
                ' On failure, the message returned by FnDelUnAuthRecs becomes the response message
                ' and slot 0 becomes "0".
                strerrmsg = strRetval(1)
                strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVarDel, ds, strerrmsg)
            End If
            ' The transaction is committed on both outcomes. Only an exception leads to a
            ' rollback.
            logdettx.FuncCommitTransaction(strUniqueId)
            Return strRetval
        Catch ex As Exception
            logdettx.FuncRollbackTransaction(strUniqueId)
            Throw
        Finally
            logdettx.FuncCloseConnection(strUniqueId)
        End Try
    End Function


    ''' <summary>
    ''' The request is parsed only to build the unique key. ds is then discarded and replaced by the
    ''' list FnRtnListItem returns for strPurpose, which is sent back as plain dataset XML with no
    ''' entity variables.
    ''' </summary>
    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ColnEntVar() As Collection
        Dim strdcsn As String

        Try
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strconn = objBbkConfig.GetCnStr
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strTime As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strscrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            struniqueid = strScreen & strCrtdBy & strTime
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose)
            Return objTDll.FnDSToXML(ds)
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Sets evTASKNAME from the boolean IsParent column of the request row and echoes the row back
    ''' with status "-1". There is no return type, so callers receive the shared StrRet array as
    ''' Object.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Dim Params As String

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

    ''' <summary>
    ''' Adds a string column and sets it on row 0 only. The call throws if the column name already
    ''' exists in table 0 or the table has no rows. It returns nothing and is used as a procedure.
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
    ''' Adds audit and key columns to the dataset parsed from strAddsXml and returns it in
    ''' attribute-form XML. For "NC" and "GC" it consults FnChkApprv using the shared struniqueid
    ''' and strScreen, so an entry point must already have set them. For example, Oprtn "MC" adds
    ''' LSTMODBY and LSTMODDT, then PURPOSE, ID and SUBID.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Dim strReturnXml As String
        Dim dsadds As DataSet
        Dim strarr() As String
        Try
            dsadds = New DataSet
            Dim dt As New DataTable
            ReDim strarr(2)
            dsadds = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strarr = objuna.FnChkApprv(struniqueid, strScreen)
                ' On "0", the row is stamped with approver "Auto", the access date and APPROVE
                ' "Y". Otherwise the approval fields are blank, APPROVE is "N" and SENDTOEDIT is
                ' "Y". Both sides then add CRTDBY and CRTDDT.
                If strarr(0) = "0" Then
                    FnAssignToDSAdd(dsadds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDSAdd(dsadds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDSAdd(dsadds, "APPROVE", "Y")
                    FnAssignToDSAdd(dsadds, "REJECT", "N")
                    FnAssignToDSAdd(dsadds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsadds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsadds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsadds, "APPROVE", "N")
                    FnAssignToDS(dsadds, "REJECT", "")
                    FnAssignToDS(dsadds, "SENDTOEDIT", "Y")
                End If
                FnAssignToDSAdd(dsadds, "CRTDBY", AccessdBy)
                FnAssignToDSAdd(dsadds, "CRTDDT", AccessdDt)
            ElseIf Oprtn = "MC" Then
                FnAssignToDSAdd(dsadds, "LSTMODBY", AccessdBy)
                FnAssignToDSAdd(dsadds, "LSTMODDT", AccessdDt)
            End If
            FnAssignToDSAdd(dsadds, "PURPOSE", Purp)
            FnAssignToDSAdd(dsadds, "ID", KeyFldID)
            FnAssignToDSAdd(dsadds, "SUBID", SubID)
            strReturnXml = objTDll.FnXMLInAttrFrmt(dsadds)
            Return strReturnXml
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Identical in effect to FnAssignToDS: it adds a string column to table 0 and sets row 0,
    ''' throwing on a duplicate name or a missing row.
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
    ''' Replaces the inner markup of the first element named TagName and returns the whole document.
    ''' The value is parsed as XML, so text such as "a&lt;b" fails to load. A missing tag leaves
    ''' elem as Nothing, and the assignment throws.
    ''' </summary>
    Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
        Dim xmldoc As New XmlDocument()
        ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
        ' input.
        xmldoc.XmlResolver = Nothing
        xmldoc.LoadXml(XMLStr)
        Dim elem As XmlElement = xmldoc.GetElementsByTagName(TagName).Item(0)
        elem.InnerXml = value
        Return xmldoc.InnerXml
    End Function
    ''' <summary>
    ''' Returns the inner markup of the first element named TagName, or "" when none exists. For
    ''' example, "&lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;/a&gt;" with "b" gives "x". It is Shared because
    ''' it uses no instance state.
    ''' </summary>
    Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Dim xmldoc As New XmlDocument()
        xmldoc.XmlResolver = Nothing
        xmldoc.LoadXml(Str)

        Dim nodelist As XmlNodeList = xmldoc.GetElementsByTagName(TagName)

        If (nodelist.Count > 0) Then
            Return nodelist(0).InnerXml
        Else
            Return ""
        End If


    End Function

End Class
End Namespace
