' Serves one server-side screen that creates, modifies, approves, fetches and deletes employee
' user records, exchanging a request XML for a two-slot string array whose first slot is a status
' ("-1" is treated as success throughout) and whose second is the response XML. Each public entry
' point first calls FnAssgnEvToStr, which parses the request into the entity-variable collection
' and a DataSet and sets shared fields such as the user, menu, branch, operation tag and the
' unique key strUnqID. That key names the connection and transaction that objtxn opens, and every
' later commit, rollback and close must use the same value. Create and modify results are queued
' through TTUnAuthorized for approval, an approval removes the queued entry, and a delete removes
' queued records. Fntask, FntaskMember and FnTaskGroup fill a TBLOMTASK table of per-control UI
' flags that travels back inside the response, and the remaining helpers draw sequence numbers or
' stamp audit columns onto DataSets.
Imports System.Xml
Imports System.Math

Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized

Imports WELNONO.INTACCTS.BL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.OM_Transaction

Namespace OM_SysAdmin

''' <summary>
''' Almost all state lives in instance fields that every entry point overwrites, so each result
''' depends on the fields set by the most recent FnAssgnEvToStr call on this instance. Calls on one
''' instance that overlap in time would therefore share and disturb one another's key, connection
''' and messages.
''' </summary>
Public Class OM_UserCreation

    ''' <summary>
    ''' Supplies the connection string, read into strconn by FnAssgnEvToStr.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    ''' <summary>
    ''' Used only by FnFetchFrmDB, which hands it the current screen schema.
    ''' </summary>
    Dim objBL As New BL_UserCreation
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Data access object for the duplicate checks and for the create, modify, approve, view and
    ''' queue-delete calls made below.
    ''' </summary>
    Dim objDAL As New DAL_UserCreation
    Dim ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' objTDll and objTheDll are both StrManip instances and are used interchangeably for
    ''' DataSet-to-XML conversion and for reading localised message text.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim objWELNONOGEN As New clsWELNONOGEN
    Private XMLSchema As String
    Private objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Keeps connections and transactions indexed by the string key strUnqID; every
    ''' FuncCreateConnection here is paired with a FuncCloseConnection in a Finally block.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New clsWELNONO
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' Queue of changes awaiting approval: creations and modifications are inserted, entries are
    ''' fetched for the U tag, and removed on delete.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    ''' <summary>
    ''' Request DataSet that most entry points parse the incoming XML into, edit, and serialise back
    ''' as the response.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    Dim objadd As New DAL_UserCreation
    ''' <summary>
    ''' Filled by FnAssgnEvToStr on each public call; FnSetToDB serialises this copy, not dsRtn,
    ''' into the approval queue entry.
    ''' </summary>
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet
    Dim objTTDepr As New StrManip
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Entity-variable collection filled from the request; every FnRtnEntColValue lookup such as
    ''' evUsrId or evBrId reads from it.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Status/XML pair shared across methods. Arrays declared with bound 2 have three slots, and
    ''' only slots 0 and 1 are used. FnAssignDescrFlds reads whatever this holds from an earlier
    ''' call.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Receives the status and XML returned by data access calls; FnSetToDB and FnFetchFrmDB return
    ''' it directly in several paths.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti, IntVald As Integer
    Dim _ParentMnuId As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems As String
    Dim StrChrgId, strapprove, strPKID, StrBrId, strSlNo, strchecksum As String
    Dim StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName As String
    ''' <summary>
    ''' strOPRTN holds the evOprtnTag that selects the branch in FnSetToDB and FnFetchFrmDB;
    ''' strUnqID is the transaction key built in FnAssgnEvToStr.
    ''' </summary>
    Dim strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode As String
    Dim strconn, strPrdId, StrCtdBy, StrCtdDt, StrDispFld, strSellerCode, StrMsgParam As String
    Dim strScripCode, strScripName, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
    Dim strScrMVal, stropbrid As String

    ''' <summary>
    ''' Performs no database work. It parses the request once into a local DataSet so that the
    ''' context fields are set, parses it again into dsRtn, and copies the evBrId value into the
    ''' control row before returning success with the response XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsValReq As New DataSet
            Dim StrResp(2) As String

            DsValReq.DataSetName = "DETAIL"

            FnAssgnEvToStr(strXml, ColnEntVar, DsValReq)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Requires dsRtn to contain a TBLCONTROL table with at least one row; otherwise the
            ' row index throws and the exception is rethrown to the caller.
            dsRtn.Tables("TBLCONTROL").Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrResp(0) = "-1"
            StrResp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrResp
        Catch
            Throw
        End Try
    End Function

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
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)

            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Must run before any method that uses strUnqID, strconn, strOPRTN or strlang. It fills DS and
    ''' the ColnEntVar field directly; every caller passes ColnEntVar, so the ByRef Coln argument
    ''' names the same collection. The function has no Return, and its callers ignore its result.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The key is the user ID, menu ID and evDateTime joined and then stripped of spaces.
            ' For example, "ab", "c" and "d e" give "abcde". Two requests with the same user, menu
            ' and timestamp therefore share one key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Saving and Updating Data
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Handles saving for the operation tags NC or GC (create), MC (modify) and A (approve).
        ' Any other tag makes no data call. One ReadCommitted transaction is opened under
        ' strUnqID, and every path ends in the Finally block, which commits or rolls back
        ' according to StrCommitFld and then closes the connection.
        Try
            Dim strChrgRet(2) As String
            Dim ds1 As New DataSet
            Dim dsLcl As New DataSet
            Dim ds2 As New DataSet
            Dim ds3 As New DataSet
            Dim strLocal As String
            Dim sChkFlg As String = "0"
            Dim DsParam As New DataSet
            StrCommitFld = "-1"
            Dim sMessage As String
            Dim strErrorno As String
            Dim sMsgOutOLd, sMessageXMLOLD, sMsgOutNew, sMessageXMLNew, sMessageXML, sMsgout, sErrMsg, sScreenXML, sToChkDt As String
            Dim sDataStr As String

            Dim ntot, nSeatVal As Integer
            Dim ChngFlg, sUsedFlg, Callfrom As String
            Dim ntotVal, nOpTag As Int32

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' evLogDt is stored with each queue insert as its check date.
            sToChkDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' EmpID from the first row of the first table is used as the screen main value for the
            ' queue, as the key for the duplicate check and as the display field; a missing column
            ' or row throws here, before the connection is opened.
            strScrMnVal = CStr(dsRtn.Tables(0).Rows(0).Item("EmpID"))
            Dim strPK As String = CStr(dsRtn.Tables(0).Rows(0).Item("EmpID"))
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = CStr(dsRtn.Tables(0).Rows(0).Item("EmpID"))
            ' The connection and the transaction are both registered under strUnqID, so the
            ' explicit commit and rollback calls below and the Finally block all act on this same
            ' transaction.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            If strOPRTN = "NC" Or _
             strOPRTN = "GC" Then
                Dim strXmlOld1 As String
                ' This snapshot of dsRtn, taken before any edits, is the XML passed to the create
                ' call.
                strXmlOld1 = objTDll.FnDSToXML(dsRtn)

                ' A non-empty result means the employee ID is already on file. The early Return
                ' still runs the Finally, which rolls back and closes the connection.
                strLocal = objDAL.FuncCRT_sCheckEmpId(strUnqID, strPK, AllowOverride)
                If strLocal <> "" Then
                    StrRet(0) = "0"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "Employee ID Already Exist", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                Else
                    StrRet(0) = "-1"
                End If

                ' CDate throws on a value that is not a date; the Catch then sets StrCommitFld to
                ' "0", so the Finally rolls back.
                Dim dteBirthDate As Date
                Dim dteJoinDate As Date

                dteBirthDate = CDate(dsRtn.Tables(0).Rows(0).Item("EmpDOB"))
                dteJoinDate = CDate(dsRtn.Tables(0).Rows(0).Item("EmpDOJ"))

                ' DateAdd moves the birth date forward by eighteen calendar years, and a join date
                ' before that is rejected, so only completed years count. A join date before the
                ' birth date is rejected too.
                If DateAdd(DateInterval.Year, 18, dteBirthDate) > dteJoinDate Then
                    ' The comparison is strict, so a join date that falls exactly on the
                    ' eighteenth anniversary passes, and a join date one day earlier is rejected.
                    ' A 29 February birth date moves to 28 February when DateAdd lands on a
                    ' non-leap year.
                    StrRet(0) = "0"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "Date Of Birth Invalid", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

                ' The request is parsed a third time into DsParam, which the data access call
                ' receives as its parameter set.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsParam, strerrmsg, _ScrXmlSchema)

                ' Receives the pre-edit snapshot, the transaction key and DsParam; its first slot
                ' decides between the P006 and E001 paths below.
                strLclRet = objDAL.FunCRT_sInterest_Concession(strXmlOld1, strUnqID, DsParam)

                ' A successful create is committed, reports the P006 message and is queued for
                ' approval. A failed one is rolled back and returned with a failure status and
                ' the E001 message, and nothing is queued.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")

                    ' The creation is committed here, before the queue insert. StrCommitFld
                    ' remains "-1", so the Finally also takes its commit path afterwards.
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                    StrCommitFld = "0"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

                ' The queued payload is the DataSet that FnAssgnEvToStr filled, keyed by menu,
                ' EmpID and branch, with the creating user and the evLogDt check date.
                strScrChangXML = objTDll.FnDSToXML(ds)
                ' StrRet is replaced by the insert's own result, so the caller receives the queue
                ' insert's status. StrCommitFld is not changed by it.
                StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrBrId, "", strCrtdBy, sToChkDt, strScrChangXML)
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then
                Dim strXmlNew2 As String
                strXmlNew2 = objTDll.FnDSToXML(dsRtn)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsParam, strerrmsg, _ScrXmlSchema)

                ' In this branch, a first slot of "-1" from FuncCRT_smodUser takes the E001 path:
                ' StrCommitFld becomes "0", so the Finally rolls back, and the call returns status
                ' "0". Any other value appends P001 and continues to the queue insert.
                strLclRet = objDAL.FuncCRT_smodUser(strXmlNew2, strUnqID, DsParam)
                If strLclRet(0) = "-1" Then
                    strMsgID = "E001"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                End If
                strScrChangXML = objTDll.FnDSToXML(ds)
                ' As in the creation branch, a change that marks no employee is refused before
                ' it is queued; otherwise the status returned is the queue insert's.
                StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrBrId, "", strCrtdBy, sToChkDt, strScrChangXML)

                ' The response is dsRtn carrying every message appended during this request.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then
                Dim strXmlNew1 As String
                strXmlNew1 = objTDll.FnDSToXML(dsRtn)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DsParam, strerrmsg, _ScrXmlSchema)

                ' On the "-1" path below, StrCommitFld becomes "0" and the E001 message is
                ' returned, so the Finally rolls back. On the other path the queued entry is
                ' deleted and P003 is reported, with StrCommitFld still "-1", so the Finally
                ' commits.
                strLclRet = objDAL.FuncCRT_sApproveUser(strXmlNew1, strUnqID, DsParam)

                If strLclRet(0) = "-1" Then
                    strMsgID = "E001"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                Else
                    ' Removes the queued entry by menu, EmpID and branch, passing the same
                    ' transaction key as the approval call.
                    objDAL.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrBrId)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTheDll.FNReadResource("P003", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                End If


            End If

            ' Reached by the A branch and by any tag not matched above. For an unmatched tag no
            ' data call is made, and the status returned is whatever strLclRet last held in this
            ' instance.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            ' Forces the Finally onto its rollback path before the exception propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to "-1" at the top of FnSetToDB and to "0" by a rejected or
            ' failed request and by an exception. This Finally therefore commits successful work
            ' and rolls back the rest.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every exit, including the early Returns and any
            ' exception.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function


    ''' <summary>
    ''' Returns nothing through its own value (it ends with Exit Function); results travel only
    ''' through the ByRef strLclRet. The strUnqID parameter hides the field of the same name inside
    ''' this method.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim intErr As Integer
            Dim strChkApp() As String
            Dim strCusID As String
            Dim strBizDate As String

            'Assign from Ent Col to strings
            strChkApp = New String(2) {}
            ' Reads evBusnsDt from ColnEntVar as it was left by the last request parsed on this
            ' instance.
            strBizDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Requires CUS_tCusMst and CUS_tShrAcctMst tables, each with at least one row. The
            ' shared StrBrId and strPrdId fields are overwritten here.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strCusID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            ' When the incoming status is "0", its message XML becomes the base that later appends
            ' build on.
            If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)

            Dim DsErr As DataSet
            Dim StrMsgParam As String

            DsErr = New DataSet
            If strChkApp(0) = "0" Then
                DsErr = objTDll.FnXMLToDS(strChkApp(1))
                ' Each error row gives an ERRORNO, whose localised text is read and has the row's
                ' VALUE substituted into it before the text is appended. The accumulated XML is
                ' copied into strLclRet(1) on every pass.
                For intErr = 0 To DsErr.Tables(0).Rows.Count - 1
                    strLclRet(0) = strChkApp(0)
                    strerrmsg1 = objTDll.FNReadResource(DsErr.Tables(0).Rows(intErr).Item("ERRORNO"), strlang, "MSG")

                    StrMsgParam = clsXMLMessage.FnAssgnMsgParam(DsErr.Tables(0).Rows(intErr).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsErr.Tables(0).Rows(intErr).Item("ERRORNO"), "ERROR", StrMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

            Exit Function

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag: M (view for modify), N (new-user
    ''' check), U (fetch a queued change) or V (no action). It opens a connection without a
    ''' transaction and closes it in the Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strmsgout, StrRet1 As String
            Dim strUsrID As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' EmpUsrID and EmpID must be present in the first row of dsRtn's first table; the U
            ' branch also needs HDU_PK_ID in TBLCONTROLDEF of ds.
            strUsrID = CStr(dsRtn.Tables(0).Rows(0).Item("EmpUsrID"))
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = CStr(dsRtn.Tables(0).Rows(0).Item("EmpID"))
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMnVal = CStr(dsRtn.Tables(0).Rows(0).Item("EmpID"))
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then 'Modify
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' Looks up the user by EmpUsrID and returns a status plus XML whose table named
                ' "Table" holds the stored record.
                StrRet = objDAL.FuncCRT_sModView(strUnqID, strUsrID, AllowOverride)
                ' StrRet(0) is a string compared with the number -1, so VB converts it to a
                ' number. "-1" matches, and a non-numeric status would throw an
                ' InvalidCastException.
                If StrRet(0) = -1 Then
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1))

                    ' Copies the stored record into the screen's control row, renaming columns on
                    ' the way: for example, EmpLName fills EmpName, DefaultRoleId fills EmpRoleID
                    ' and StatFlg fills Status.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpBrId") = dsAdd.Tables("Table").Rows(0)("BrId")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpUsrID") = dsAdd.Tables("Table").Rows(0)("UsrID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpID") = dsAdd.Tables("Table").Rows(0)("EmpId")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpName") = dsAdd.Tables("Table").Rows(0)("EmpLName")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpDOB") = dsAdd.Tables("Table").Rows(0)("DOB")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpDOJ") = dsAdd.Tables("Table").Rows(0)("DOJ")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpDesg") = dsAdd.Tables("Table").Rows(0)("Desgn")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpGrade") = dsAdd.Tables("Table").Rows(0)("Grade")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpRoleID") = dsAdd.Tables("Table").Rows(0)("DefaultRoleId")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("EmpGender") = dsAdd.Tables("Table").Rows(0)("Gender")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Status") = dsAdd.Tables("Table").Rows(0)("StatFlg")

                    StrRet(0) = "-1"

                Else

                    ' StrRet(0) is not touched here, so the caller receives the status that
                    ' FuncCRT_sModView returned.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "User Not Exist", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    Return StrRet
                End If


            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' A non-empty result means the user ID is already taken. In that path StrRet(0)
                ' keeps whatever value the shared field already had.
                StrRet1 = objDAL.FuncCRT_sCheckUsrId(strUnqID, strUsrID, AllowOverride)
                If StrRet1 <> "" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "User Already Exist", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                Else
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "U" Then 'Un auth
                ' Fetches the queued record by the primary key from TBLCONTROLDEF; any status
                ' other than "-1" is returned with dsRtn as the response.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                If strLclRet(0) <> "-1" Then
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If
                dss = objTDll.FnXMLToDS(strLclRet(1))
                ' The returned XML is built from dsnew. The dsRtn reassigned below does not
                ' reach the caller.
                dsnew = objTDll.FnXMLToDS((dss.Tables(0).Rows(0).Item(0)))

                If strLclRet(0) = "-1" Then
                    dsRtn = objTheDll.FnXMLToDS(strLclRet(1))
                    dsRtn = objTheDll.FnXMLToDS((dsRtn.Tables(0).Rows(0).Item(0)))
                End If

                ' The integer -1 is stored into a string slot, giving "-1".
                strLclRet(0) = -1
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)

                Return strLclRet

            ElseIf strOPRTN = "V" Then
            End If

            ' Reached by M, by N when the user is new, by V and by any unmatched tag; it returns
            ' dsRtn together with StrRet(0).
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the queued records for a customer and reports the result under one transaction.
    ''' Retry is set to True once the transaction is open and cleared after the explicit commit or
    ''' rollback, so the Finally rolls back only when an exception skipped that point.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim Retry As Boolean
        Try
            Dim strMsg As String
            Dim strParam As String
            Dim StrDelRet(2) As String
            Dim StrDelUnRet(2) As String

            StrDelRet(0) = "-1"
            StrDelUnRet(0) = "-1"
            Dim DsErr As New DataSet
            Dim sCallfrm As String = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            ' The screen main value joins BrId and CusID with a pipe; for example, BrId "01" and
            ' CusID "C7" give "01|C7". This value selects which queued records are deleted.
            StrBrId = CStr(ds.Tables(0).Rows(0).Item("BrId"))
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
            strScrMnVal = CStr(ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID"))
            strTblName = ds.Tables(0).TableName

            ' Requires a TBLCONTROL table with ScrMVal and MnuID columns, and a CUS_tCusMst table
            ' with MemLName.
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            StrDispFld = CStr(ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName"))

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            Retry = True


            ' sCallfrm and StrDelRet(0) are both set to "-1" earlier in this method, so control
            ' takes this branch and then its Else, reaching FnDelUnAuthRecs.
            If sCallfrm = "-1" Then
                If Not StrDelRet(0) = "-1" Then StrCommitFld = "0"

                If Not StrDelRet(0) = "-1" Then
                    DsErr = objTDll.FnXMLToDS(StrDelRet(1))

                    For IntVald = 0 To DsErr.Tables(0).Rows.Count - 1
                        strMsg = objTDll.FNReadResource(DsErr.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        strParam = clsXMLMessage.FnAssgnMsgParam(DsErr.Tables(0).Rows(IntVald).Item("VALUE"), strMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsErr.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strParam, "")
                        StrDelRet(0) = "0"
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Next
                Else
                    ' A status of "-1" appends P002 and keeps the commit flag. Any other status
                    ' sets StrCommitFld to "0", appends E001 and marks the result with "1" rather
                    ' than "0".
                    StrDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not StrDelRet(0) = "-1" Then StrCommitFld = "0"

                    If StrDelRet(0) = "-1" Then
                        If Not StrDelRet(0) = "-1" Then StrCommitFld = "0"
                        If StrDelRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            StrDelRet(0) = "-1"
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrDelRet(1)
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrDelRet(0) = "1"
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                StrDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If Not StrDelRet(0) = "-1" Then StrCommitFld = "0"

                If StrDelRet(0) = "-1" Then
                    If Not StrDelRet(0) = "-1" Then StrCommitFld = "0"
                    If StrDelRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        StrDelRet(0) = "-1"
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrDelRet(1)
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrDelRet(0) = "1"
                    StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If

            ' The caller's status comes from this commit decision ("-1" after a commit, "0" after
            ' a rollback), not from StrDelRet(0); only the message XML is taken from StrDelRet.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                Retry = False
                StrDelUnRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                Retry = False
                StrDelUnRet(0) = "0"
            End If

            StrDelUnRet(1) = StrDelRet(1)
            Return StrDelUnRet

        Catch
            Throw
        Finally
            If Retry = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Works from the module-level StrRet rather than a parameter. When its status is "-1", BrName
    ''' and SellerCode are taken from the first row of its XML and written as display values into
    ''' the first row of LON_tInstEnt, which must already have DBrID and DSellerCode columns.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            'Preserve these variable in Module level and use it for further process
            'StrRet  --- Return detail        
            'ds          ----  Returning XML
            Dim DStmp As New DataSet

            If StrRet(0) = "-1" Then
                'No vlidation failure condition. So proceed with only minimum check here
                DStmp = objTheDll.FnXMLToDS(StrRet(1))
                If ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") = False Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = DStmp.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = DStmp.Tables(0).Rows(0).Item("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns list items as XML for the requested purpose. Param and Value are matched by
    ''' position, so each parameter name must be added together with its value.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            'Use validatefn for kind of source BL returns
            Dim DsLocal As New DataSet
            Dim Value As New Collection, Param As New Collection
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' For LCharge the product comes from the first row of CUS_tShrAcctMst. It becomes
                ' "Manual" when the value is null or the table has no rows, and it keeps its
                ' previous value when the PrdID column is absent.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull((ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"))) = True Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"))
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                Param.Add("@P_PrdID")
                Value.Add(strPrdId)
            End If
            ' FuncInitComp is called immediately before each list fetch.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Value, Param)
            Return (objTDll.FnDSToXML(DsObj))
        Catch ex As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Handles a change in the TXTConstCode, CBOCustomerType or TXTPrdID controls by rebuilding
    ''' TBLOMTASK in dsRtn and returning dsRtn as XML. The status starts as "-1" and becomes "0"
    ''' when a V002 validation message is added.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dsRep As New DataSet
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            Dim strUIRet(2) As String
            Dim singleval, strConProDate, strLoclMsg, strflag As String
            strLclRet(0) = "-1"
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Requires CUS_tCusMst with BrID and ConstCode, and CUS_tShrAcctMst with PrdID, each
            ' with a first row.
            StrBrId = CStr(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID"))
            strPrdId = CStr(dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"))
            Dim objConCod As Object
            objConCod = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim strConty As String


            If objConCod <> "" And ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    dsRep = objTDll.FnXMLToDS(strLclRet(1))

                    ' A ConstType of "Individual" selects flag set "I" for Fntask; any other value
                    ' selects "O".
                    If dsRep.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConty = "I"
                    Else
                        strConty = "O"
                    End If

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsRep.Tables(0).Rows(0).Item("ConstType")

                    ' FntaskMember removes and recreates TBLOMTASK, so it must run before Fntask,
                    ' which appends its rows to that table. When the customer type is neither
                    ' "Member" nor "Non Member", Fntask writes into whatever TBLOMTASK dsRtn
                    ' already holds.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If

                    Call Fntask(dsRtn, "", strConty)
                Else
                    ' V002 is filled in with the screen caption of CUS_tCusMst.ConstCode, read
                    ' from ScrXmlCaption.
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")

                    strflag = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strflag, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' A customer type change always applies the individual flag set "I", whatever the
            ' constitution type.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    Call FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    Call FntaskMember(dsRtn, "NonMem")
                End If
                Call Fntask(dsRtn, "", "I")

            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    Dim Rst As New DataSet
                    If Rst.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = Rst.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = Rst.Tables(0).Rows(0).Item("PrdShrtDesc")

                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConty = "I"
                        Else
                            strConty = "O"
                        End If

                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If

                        Call Fntask(dsRtn, "", strConty)
                    End If

                    ' Appends every returned charge ID to the existing ChargeId value, with a pipe
                    ' after all but the last row. For example, rows A, B and C add "A|", "B|" and
                    ' "C", giving "A|B|C".
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"

                Else
                    ' V002 here names the CUS_tShrAcctMst.PrdID caption.
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")

                    strLoclMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strLoclMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' Replaces any earlier XML in slot 1 with dsRtn, which carries both the TBLOMTASK rows
            ' and every message appended so far.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row for each of the seventeen listed controls (the arguments run
    ''' enable, visible, read-only, row-hide, clear). Edits land in the caller's DataSet even though
    ''' it is passed ByVal, and the function has no Return.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnChng As Boolean
            blnChng = False

            ' U and H both become ReadOnly. AM first adds rows for TXTConstCode and TXTPrdID and
            ' is not ReadOnly, so the editable rows follow as well.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
            End If

            If Not strmode = "ReadOnly" Then

                ' In editable mode, "I" makes the controls enabled and visible, and any other
                ' value hides their rows and disables them.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                End If

            Else

                ' In read-only mode, "I" shows the controls as visible and read-only, and any
                ' other value makes them read-only with their rows hidden.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)

                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and adds rows for the member-account controls. Callers shown
    ''' here pass only strCusType, so strmode is empty and the editable variants apply.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnChng As Boolean
            blnChng = False
            Dim cols As DataColumnCollection
            Dim row As DataRow
            Dim strtask As String
            ' DataTableCollection.Remove by name throws if the table is absent, so the DataSet
            ' must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row is added before the columns exist. Because FnTaskGroup is always
            ' called with IsNewDataRow True, every later row is added after it, so row 0 remains
            ' empty: the first call writes row 1.
            row = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(row)

            cols = ds.Tables("TBLOMTASK").Columns

            'Create a new column
            With cols
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            strtask = ""
            ' "Mem" shows the member details and "NonMem" hides them; any other value adds no rows
            ' beyond the blank one.
            If strCusType = "Mem" Then
                strtask = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strtask = "HideMemDet"
            Else
                strtask = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strtask = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                    ' Requires a first row in CUS_tShrAcctMst. Only the exact value "Yes" shows
                    ' the repatriation controls; anything else hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                End If

            ElseIf strtask = "HideMemDet" Then
                ' Eleven controls are hidden, each row flagged invisible with its row hidden.
                FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "Sequence Generator Function"

    ''' <summary>
    ''' The schema string is passed to every FuncGetXMLString call in this class.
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
    ''' Supplies the field captions that are substituted into V002 validation messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Value column of the first row of the XML that GetNextValue produces. The
    ''' strUnqID parameter hides the field, so the caller chooses the key.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strNewSeq As String, strXmlOut As String
            With objseq
                strNewSeq = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value means the sequence for Purpose has no state yet, so it is
                ' initialised before the next value is read.
                If strNewSeq = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", CStr(1), "", "", "", "", 0)

                    ' On first use the prefix and suffix are passed to GetNextValue; later calls
                    ' pass strlocation in their place.
                    strXmlOut = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return ((objTDll.FnXMLToDS(strXmlOut)).Tables(0).Rows(0).Item("Value"))
                Else
                    strXmlOut = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return ((objTDll.FnXMLToDS(strXmlOut)).Tables(0).Rows(0).Item("Value"))
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK, which must already exist with the seven columns
    ''' that FntaskMember creates. With IsNewDataRow it appends a row and writes that row; otherwise
    ''' it overwrites the current last row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Chr(0), Optional ByVal yRnVisible As Char = Chr(0), Optional ByVal yRnReadOnly As Char = Chr(0), Optional ByVal yRnRowHide As Char = Chr(0), Optional ByVal yRnClearCtl As Char = Chr(0), Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim indRowNo As Integer
            ' For example, with three rows, False writes row 2 and True adds and writes row 3.
            ' With an empty table and False the index is -1, and the row access throws.
            indRowNo = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                indRowNo = indRowNo + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= indRowNo Then
                    Dim drRowNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drRowNew)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("CTLID") = CtlID
            ' Chr(0) is the "not given" marker, so an omitted flag is stored as an empty string.
            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("ENABLE") = ""
            End If
            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("READONLY") = ""
            End If
            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("CLEARCTL") = ""
            End If
            ' VB treats Nothing as an empty string when comparing strings, so an empty
            ' FocusToCtlID is also stored as an empty string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(indRowNo).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets the next value for the purpose and branch, then passes it back through SetNextValue;
    ''' when that reports Changed other than "0", its Value replaces the original. If no table or
    ''' row comes back, Exit Function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strOutSP, strOutXml As String, DSOut As New DataSet, DsID As New DataSet
            With objseq
                DSOut = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If DSOut.Tables.Count > 0 Then
                    If DSOut.Tables(0).Rows.Count > 0 Then
                        strOutXml = CStr(DSOut.Tables(0).Rows(0).Item("Value"))
                        DsID = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strOutXml, strPurpose, "", strBrID))
                        If DsID.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strOutXml = CStr(DsID.Tables(0).Rows(0).Item("Value"))
                        End If
                        Return strOutXml
                    End If
                End If
            End With
            Exit Function
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for the purpose using the shared StrBrId field as the branch and does
    ''' not call SetNextValue. The result must contain at least one table; an empty table returns
    ''' Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strOutSP As String, strOutXml As String, DSOut As New DataSet, DsID As New DataSet
            With objseq
                DSOut = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))
                If DSOut.Tables(0).Rows.Count > 0 Then
                    strOutXml = CStr(DSOut.Tables(0).Rows(0).Item("Value"))
                    Return strOutXml
                End If
            End With
            Exit Function
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Parses strAddsXml and stamps approval and audit columns onto its ITEMDET table, then returns
    ''' that DataSet as attribute-format XML. It relies on the strUnqID and StrMnuId fields set by
    ''' FnAssgnEvToStr.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String,
                        ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String,
                        ByVal Oprtn As String) As String
        Try
            Dim strEnqFilter As String
            Dim DS As New DataSet, strAppr(2) As String, strReturnXml As String
            Dim dtCurDt As DataTable = New DataTable
            DS = objTDll.FnXMLToDS(strAddsXml)
            ' For NC and GC, an FnChkApprv status of "0" marks the record as auto-approved. Any
            ' other status marks it for editing. Since FnAssignToDS skips empty values, the blank
            ' approver and date leave existing column values in place.
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strAppr = objuna.FnChkApprv(strUnqID, StrMnuId)

                If strAppr(0) = "0" Then
                    FnAssignToDS(DS, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DS, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DS, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DS, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DS, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(DS, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DS, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DS, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DS, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DS, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                FnAssignToDS(DS, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DS, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DS, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(DS, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DS, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                Dim intCnt As Integer
                strAppr = objuna.FnChkApprv(strUnqID, StrMnuId)

                If strAppr(0) = "0" Then
                    FnAssignToDS(DS, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DS, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DS, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DS, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DS, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(DS, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DS, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DS, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(DS, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DS, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DS, "SUBID", SubID, "ITEMDET")
            End If
            ' The creator and creation time are written on every path, including any operation tag
            ' not handled above.
            FnAssignToDS(DS, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DS, "CRTDDT", AccessdDt, "ITEMDET")
            strReturnXml = objTDll.FnXMLInAttrFrmt(DS)


            Return strReturnXml
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' TblNumber is a string, so Tables(TblNumber) looks a table up by name: the default "0" means
    ''' a table named "0", not the first table. A missing column is added as a string column, and a
    ''' non-empty value is written to every row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                ' When the value is empty, a newly added column stays null in every row.
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not ItmVal = "" Then
                    ' An existing column is written in every row, as a new one is.
                    For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                    Next
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column unconditionally, so a name that already exists makes Columns.Add throw. The
    ''' value is written only into row 0, which must exist.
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
    ''' Same outcome as FnAssignToDS: the column is added when missing, and a non-empty value is
    ''' written to every row. The existence check compares each column name in turn with =, and the
    ''' table is again looked up by name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim i As Integer, blnFound As Boolean = False
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region
End Class
End Namespace
