' Handles the server side of one code-maintenance screen. The public entry points parse the
' incoming screen XML into the shared dsOM data set and the ColnEntVar entity collection, read
' user, menu, branch, date and operation tag values, and dispatch on that tag. FnFetchFrmDB covers
' new-key checks and viewing of live, queued and draft records, FnSetToDB routes confirm, approve,
' reject and draft saves, and FnDeleteFrmDB deactivates a code. Database work runs on a connection
' that objTxn keys by a unique ID built from menu, user and log date; entry points open and close
' it, while the private helpers begin and commit or roll back transactions on it. Most results
' come back as a string array whose element 0 is "-1" when the work went through and whose element
' 1 carries response XML rebuilt from dsOM, the entity values and the accumulated messages.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.DAL_WELNONO
Imports WELNONO.SAM.BL
Imports WELNONO.WELNONOGEN

Namespace OM_SysAdmin
''' <summary>
''' Request state lives in instance fields rather than parameters, so the private helpers depend on
''' values an entry point set earlier on the same instance, and one instance cannot serve two
''' requests at once without their IDs, data set and messages overwriting each other.
''' </summary>
Public Class OM_SAM_General
    ''' <summary>
    ''' Working data set. Every FuncGetXMLString call refills it, and FnApprove, FnChkRtnDS and
    ''' FnFetchHDU replace it outright so that the response XML is serialised from the record
    ''' actually fetched or approved.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Rewritten on each parse. FnRtnEntColValue reads request values such as evUsrId from it, and
    ''' the fetch paths overwrite evRecModifiedStatus, evModifiedBy and evModifiedDate before
    ''' FuncSetXMLString serialises it back.
    ''' </summary>
    Dim ColnEntVar() As Collection 'Collection for Entity Col Names, values and DataTypes
    Dim strLang As String
    ''' <summary>
    ''' Set to "Y" right after each BeginTransaction and back to "N" after commit or rollback, so
    ''' the Catch blocks in FnSetDetl, FnApprove, FnReject and FnSetDraft roll back only while a
    ''' transaction is still open.
    ''' </summary>
    Dim strTxnFlg As String = "N" 'Variable to know whether transaction is opened in function
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. FnSetDetl uses it to delete the draft after a "GC" save, and
    ''' FnFetchHDU uses it to look up a draft or queued record.
    ''' </summary>
    Dim strKeyID As String
    ''' <summary>
    ''' Record key and display text used for the unauthorized queue and the draft tables. The fetch
    ''' and delete paths set both to Code, while FnFetchFrmDB and the "NC"/"GC" save take the
    ''' display text from DCode.
    ''' </summary>
    Dim strScrMVal, strScrDispVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Dim strScrID, strUsrID, OprBrID As String
    ''' <summary>
    ''' strUnqID is the key objTxn uses to find the connection and transaction, so every call made
    ''' during one request must pass the same string.
    ''' </summary>
    Dim strOPRTN, strMnuID, strLogDt, strUnqID, strBRSID As String
    Dim strLyears, strLMon, strLDay, strUYears, strUmon, strUday As String
    Dim strLAmt, strUAmt As String
    ''' <summary>
    ''' Snapshot of the prepared save data set, which FnSetDetl serialises into the unauthorized
    ''' queue when an approval step exists.
    ''' </summary>
    Dim dsUna As DataSet = New DataSet
    Dim strLper, strUper, strslabdet As String
    ''' <summary>
    ''' When _ParentMnuId is not empty, FnSetUnAuthorize also queues the record under the parent
    ''' menu and stores _ParentXML as that entry's payload.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    ''' <summary>
    ''' strTName is "SAM_tGeneral", set by FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB. The private
    ''' helpers index dsOM.Tables(strTName), so they must run after one of those.
    ''' </summary>
    Dim strOprBrID, strTName As String
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objdal As New DAL_SAM_General.DAL_SAM_General
    Dim objBL As New SAM.BL.BL_SAM_General

    ''' <summary>
    ''' objTxn holds the connections and transactions, each addressed by the unique ID string passed
    ''' into its calls.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft


    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse in this class and copied onto objBL or objdal
    ''' before key validation and saves.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption schema copied onto objBL and objdal alongside ScrXmlSchema.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value makes FnSetUnAuthorize check the parent menu's queue entry and, if it is
    ''' absent, create it before the current entry.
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
    ''' XML stored as the payload of the parent menu's queue entry when FnSetUnAuthorize creates it.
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
    ''' Handles read-side operations. The connection is opened here for the whole call and closed in
    ''' Finally, so FnView and its helpers reuse it without opening their own. Tag "N" runs key
    ''' validation, "V", "U", "M", "H" and "G" go to FnView, and any other tag returns the array
    ''' with every element Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' VB sizes arrays by upper bound, so (2) gives three elements; only elements 0 and 1
            ' are filled.
            Dim strRetvalues(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "SAM_tGeneral"
            ' Row 0 of SAM_tGeneral must exist with Code and DCode columns, or this throws before
            ' any connection is opened.
            strScrMVal = dsOM.Tables(strTName).Rows(0).Item("Code")
            strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("DCode")

            ' Example: menu "M1", user "U7" and log time "T9" give "M1U7T9". FnConfirm,
            ' FnSetDraft, FnApprove and FnReject rebuild the ID in the same order, so they address
            ' the same connection.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema

                    ' When validation returns "-1", the response is replaced by XML serialised
                    ' from this class's own parsed dsOM and messages. Any other status passes
                    ' objBL's response through unchanged.
                    strRetvalues = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strRetvalues(0) = "-1" Then
                        strRetvalues(1) = ""
                        strRetvalues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                Case "V", "U", "M", "H", "G"
                    strRetvalues = FnView(strUnqID, XMLStr)
            End Select

            Return strRetvalues
        Catch ex As Exception
            Throw
        Finally
            ' Runs both on success and on a rethrown exception, so the connection keyed by
            ' strUnqID is released either way.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Write-side dispatcher. It opens no connection itself: FnConfirm and FnSetDraft each open and
    ''' close their own after reading the fields set here. "NC", "MC", "GC", "A" and "R" go to
    ''' FnConfirm, and "NF" and "GF" save a draft. Any other tag returns an array of Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetvalues(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "SAM_tGeneral"

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strRetvalues = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    strRetvalues = FnSetDraft(XMLStr)
            End Select

            Return strRetvalues
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deactivates a record for tag "D". Here the unique ID puts the user before the menu, unlike
    ''' the other entry points. It only has to match within this call, because the connection is
    ''' opened and closed here. Element 0 ends as "-1" only when every step in the chain returned
    ''' "-1", and that is also the only case that commits.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRetval(2), strCode As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "SAM_tGeneral"

            strUnqID = strUsrID & strMnuID & strLogDt
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Table-lock no-wait level. The transaction starts before the checks, so the approval
            ' check, the queue deletion and the update commit or roll back as one unit.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ConstTblLockNoWait)

            strCode = dsOM.Tables(strTName).Rows(0).Item("Code")
            strScrMVal = strCode
            strScrDispVal = strCode
            Select Case strOPRTN
                ' The branch depends on FnCodeApprvdChk. A result of "-1" takes the plain path of
                ' deleting queued entries and then updating the code. Any other result first calls
                ' FnAcctEntSendToEditChk with the record's BrID and BRDID, and only a "-1" there
                ' allows the same delete and update.
                Case "D"
                    'This operation is directly for those screens which does not have approval process.
                    'For avoiding approval process same operation will be done as additional verify operation.
                    strRetval(0) = objdal.FnCodeApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("Code"))
                    If strRetval(0) = "-1" Then
                        'Unauthorized record delete
                        strRetval = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If strRetval(0) = "-1" Then
                            'Fetched code to be inactivated
                            strRetval = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                            ' Update succeeded: the P002 text is looked up in the user's language
                            ' and appended. Element 1 holds the interim message string until it is
                            ' rebuilt below.
                            If strRetval(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                strRetval(1) = StrErrMsg
                            Else
                                ' Update failed: the DAL's message becomes the message text, and
                                ' element 0 is forced to "0" so the commit test below rolls back.
                                StrErrMsg = strRetval(1)
                                strRetval(0) = "0"
                            End If
                        End If
                    Else
                        strRetval(0) = objdal.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("BRDID"))
                        If strRetval(0) = "-1" Then
                            strRetval = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If strRetval(0) = "-1" Then

                                strRetval = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                If strRetval(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = strRetval(1)
                                    strRetval(0) = "0"
                                End If
                            End If
                        Else
                            'Record Cannot be deleted as it has been verified.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If
                    ' Commits only when the chain ended in "-1". A "0" from any step rolls back.
                    ' So does the V099 branch, whose element 0 still holds the check's result.
                    If strRetval(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If
                    'Delete operation executed
            End Select
            ' The response is rebuilt from the parsed dsOM and the messages gathered above,
            ' replacing whatever element 1 held.
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetval
        Catch ex As Exception
            ' Rolls back without consulting strTxnFlg before rethrowing; the Finally block then
            ' closes the connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles control events. Only Ctrl "TXTAcctID" does any work, and every call returns "-1"
    ''' with XML rebuilt from the parsed request. This method does not set strUnqID or strConn, so
    ''' it relies on the values an earlier entry point left on this instance.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetval(2) As String
            Dim strFuncTag As String
            Dim strRetBeforeFalg, strRetAfterFalg As String
            Dim strRetvalues(2) As String
            Dim DrMain As DataRow
            Dim dsResult As DataSet
            Dim dsChqResult As DataSet
            Dim strBrID, strprdid, STRHONCHQACCT, strOPTRID, strACCTID, strDrawnBnk As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '****************Control Calls : Start *****************
            If (Ctrl = "TXTAcctID") Then
                ' Opens a connection just for the two lookups. The inner Finally closes it and
                ' also releases the row and data set references.
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Try
                    DrMain = dsOM.Tables("BRS_tInstrAcctLink").Rows(0)
                    strBrID = DrMain.Item("BRID_BRS_tInstrAcctLink")
                    strOPTRID = DrMain.Item("OprtnID")
                    strACCTID = DrMain.Item("AcctID")
                    ' The first lookup fills the D-prefixed display columns of BRS_tInstrAcctLink
                    ' row 0 with branch, operation and customer names. An empty result table makes
                    ' Rows(0) throw.
                    dsResult = objdal.FnBRS_sGetOprCusName(strUnqID, strBrID, strOPTRID, strACCTID)
                    DrMain.Item("DBRID_BRS_tInstrAcctLink") = dsResult.Tables(0).Rows(0).Item("BrName")
                    DrMain.Item("DOprtnID") = dsResult.Tables(0).Rows(0).Item("OprtnName")
                    DrMain.Item("DAcctID") = dsResult.Tables(0).Rows(0).Item("CusName")
                    DrMain = dsOM.Tables("BRS_tBillsReceivDet").Rows(0)
                    strBrID = DrMain.Item("BrID")
                    STRHONCHQACCT = DrMain.Item("BRSPrdId")
                    strOPTRID = DrMain.Item("BRSAcctID")
                    strDrawnBnk = DrMain.Item("DrawnBnk")
                    ' Second lookup, for the BRS_tBillsReceivDet row. The product ID travels in
                    ' STRHONCHQACCT and the account ID in strOPTRID, and the returned branch,
                    ' product, account and bank names go into the matching D-prefixed columns.
                    dsChqResult = objdal.FnBRS_sRecEntryDetls(strUnqID, strBrID, STRHONCHQACCT, strOPTRID, strDrawnBnk)
                    DrMain.Item("DBrID") = dsChqResult.Tables(0).Rows(0).Item("BrName")
                    DrMain.Item("DBRSPrdId") = dsChqResult.Tables(0).Rows(0).Item("BRSPrdDesc")
                    DrMain.Item("DBRSAcctID") = dsChqResult.Tables(0).Rows(0).Item("BRSAcctName")
                    DrMain.Item("DDrawnBnk") = dsChqResult.Tables(0).Rows(0).Item("BankName")
                Catch ex As Exception
                    Throw
                Finally
                    objTxn.FuncCloseConnection(strUnqID)
                    DrMain = Nothing
                    dsResult = Nothing
                    dsChqResult = Nothing
                End Try
            End If
            strRetval(0) = "-1"
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetval
            '****************Control Calls : End *****************
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares the opening page. It parses into a fresh data set, copies evBrID into TBLCONTROL
    ''' OprBrID and returns "-1" with the serialised response. No database call is made.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetval(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strRetval(0) = "-1"
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strRetval
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for the given purpose as plain data-set XML from FnDSToXML. This output
    ''' is not wrapped by FuncSetXMLString, so no entity values or messages travel with it. The
    ''' request XML only supplies user, menu and date for the unique ID. dsOM is replaced by the
    ''' list result, and the two collections are passed in empty.
    ''' </summary>
    Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim evColTemp As New Collection
            Dim evColItem As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt

            objDALBSy.FuncInitComp()

            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, evColItem, evColTemp)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one UI task row into TBLOMTASK of the given data set, which is changed in place
    ''' through ByRef. Without IsNewDataRow the last existing row is overwritten; with it a row is
    ''' appended. Example: with 3 rows intRows starts at 2; IsNewDataRow makes it 3, the test 3
    ''' &lt;= 3 holds, a row is added, and row 3 gets the values. On an empty table without
    ''' IsNewDataRow the index is -1 and the row access throws. The function returns Nothing.
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intRows As Integer
            Dim drTask As DataRow

            intRows = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If (IsNewDataRow = True) Then
                'Add New Record
                intRows = intRows + 1
                ' The row count equals intRows at this point, so this test holds on every call
                ' with IsNewDataRow set.
                If (dsTask.Tables("TBLOMTASK").Rows.Count <= intRows) Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRows).Item("CTLID") = CtlID

            ' An omitted Char parameter is Nothing, which is Chr(0), so comparing with Nothing
            ' detects omission. The column is then set to an empty string rather than left DBNull.
            ' Each flag below follows the same pattern.
            If (Not (yRnEnable = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("ENABLE") = ""
            End If

            If (Not (yRnVisible = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("VISIBLE") = ""
            End If

            If (Not (yRnReadOnly = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("READONLY") = ""
            End If

            If (Not (yRnRowHide = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("ROWHIDE") = ""
            End If

            If (Not (yRnClearCtl = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("CLEARCTL") = ""
            End If

            ' For a String, = Nothing also matches "", so an omitted FocusToCtlID and an empty one
            ' both write "".
            If (Not (FocusToCtlID = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRows).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens the connection for confirm, approve and reject, using the fields that FnSetToDB set,
    ''' and closes it in Finally. The helpers begin and end their own transactions on it. "NC", "MC"
    ''' and "GC" are saves, "A" approves and "R" rejects.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strRetvalues(2) As String
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                strRetvalues = FnSetDetl(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "A" Then
                strRetvalues = FnApprove(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                strRetvalues = FnReject(strUnqID, XMLStr, AllowOverride)
            End If
            Return strRetvalues
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen record. dsTemp, a copy of dsOM, receives the flag and audit columns and is
    ''' what gets written; dsOM stays as parsed, and the response is built from it. FnChkApprv
    ''' decides the flags: "0" means there is no approval step, so the record is saved as approved;
    ''' otherwise it is saved pending with SENDTOEDIT "Y". After a successful save, an approval step
    ''' also queues the record through FnSetUnAuthorize. Element 0 is "-1" on commit and "0" on
    ''' rollback.
    ''' </summary>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim dsTemp As New DataSet
        Dim dsTemp1 As New DataSet
        Dim strCode As String
        Try
            Dim strReturnval(2) As String
            Dim strRetval(2) As String
            Dim strRetvalues(2) As String
            Dim dsTemp3 As DataSet
            Dim strGrdXML As String
            Dim Rowcnt As Integer

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Throws if TBLCONTROLDEF or its first row is missing. The key is only used
            ' afterwards, to delete the draft of a "GC" save.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            dsTemp = dsOM.Copy
            objdal.ScrXmlSchema = XMLSchema
            objdal.ScrXmlCaption = ScrXmlCaption

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                strRetvalues = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRetvalues(0) = "0" Then
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    dsUna = dsTemp.Copy
                Else
                    ' FnAssignToDS skips "" values, so a pending record gets DBNull in
                    ' LSTAPPRVDBY, LSTAPPRVDDT and REJECT.
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTemp, "APPROVE", "N")
                    FnAssignToDS(dsTemp, "REJECT", "")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    dsUna = dsTemp.Copy
                End If

                FnAssignToDS(dsTemp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTemp, "CRTDDT", strLogDt)

                ' The transaction begins only after the data set is prepared, so a failure while
                ' adding columns throws with nothing to undo. strTxnFlg tells Catch that a
                ' transaction is now open.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ConstTblLockNoWait)
                strTxnFlg = "Y"
                strScrMVal = dsOM.Tables(strTName).Rows(0).Item("Code")
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("DCode")
                ' The insert receives dsTemp, not dsOM, serialised together with the entity
                ' values.
                strRetval = objdal.FnSAM_sGeneral_Ins(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)
                StrErrMsg = strRetval(1)

                ' The snapshot is taken again after CRTDBY and CRTDDT are added, so the queued
                ' payload for "NC" and "GC" includes them and the earlier snapshots are
                ' superseded.
                dsUna = dsTemp.Copy
                ' For "GC" the draft keyed by strKeyID is deleted in the same transaction. A "0"
                ' there appends P027 and leaves element 0 at "0", so the insert is rolled back as
                ' well.
                If strOPRTN = "GC" And strRetval(0) = "-1" Then
                    strRetval = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If strRetval(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        strRetval(1) = StrErrMsg
                    End If
                End If
            ElseIf strOPRTN = "MC" Then

                strCode = dsOM.Tables(strTName).Rows(0).Item("Code")
                strScrMVal = strCode
                strScrDispVal = strCode

                ' For "MC" the snapshot is taken before any flag columns are added, so the queued
                ' payload carries the submitted data without APPROVE or SENDTOEDIT.
                dsUna = dsTemp.Copy

                strRetvalues = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                ' Both paths record the modifier; APPROVE and SENDTOEDIT differ.
                If strRetvalues(0) = "0" Then
                    'No approval process
                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                Else
                    'Approval process exists
                    FnAssignToDS(dsTemp, "APPROVE", "N")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                End If
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ConstTblLockNoWait)
                strTxnFlg = "Y"
                ' Updates the existing row. The DAL's message is kept on either outcome, and
                ' element 0 decides commit or rollback below.
                strRetval = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)
                If strRetval(0) = "-1" Then
                    StrErrMsg = strRetval(1)
                Else
                    StrErrMsg = strRetval(1)
                End If
            End If

            If strRetval(0) = "-1" Then

                ' Second FnChkApprv call. A result of "-1" means an approval step exists, so the
                ' saved record is queued. Any other result means nothing is queued, and element 0
                ' is forced to "-1" so the save commits.
                strRetval = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If strRetval(0) = "-1" Then

                    ' Every grid row in the snapshot is marked "U" in grdrecstatus before queuing;
                    ' for example, a 2-row grid is queued with both rows marked "U". This throws
                    ' if TBLCONTROL row 0 lacks GridDetails_GrdXml.
                    strGrdXML = dsUna.Tables("TBLCONTROL").Rows(0).Item("GridDetails_GrdXml")
                    dsTemp3 = objTTDepr.FnXMLToDS((strGrdXML), "")
                    For Rowcnt = 0 To dsTemp3.Tables(0).Rows.Count - 1
                        dsTemp3.Tables(0).Rows(Rowcnt).Item("grdrecstatus") = "U"
                    Next

                    dsUna.Tables("TBLCONTROL").Rows(0).Item("GridDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTemp3)
                    ' The queued payload is the snapshot as plain data-set XML. A "0" from queuing
                    ' appends E002 and leads to rollback, which undoes the saved row too.
                    strRetval = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)
                    If strRetval(0) = "0" Then
                        'Insertion failed in table for UnAuthorized"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    strRetval(0) = "-1"
                End If
            End If

            ' Example for "NC" with an approval step: the first FnChkApprv returns "-1", giving
            ' APPROVE "N". The insert returns "-1", the second check returns "-1" and the record
            ' is queued. Queuing returns "-1", so the transaction commits and element 0 is "-1".
            If strRetval(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strReturnval(0) = "-1"
                strReturnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                strReturnval(0) = "0"
                strReturnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strReturnval
        Catch
            ' Rolls back only while strTxnFlg shows an open transaction, then rethrows.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Approves a queued record for tag "A". objUnAuth.FnApprove returns a status. "1" carries the
    ''' queued payload and leads to the update. "2" appends P014 and is treated as success. "3", "4"
    ''' and "5" append P007, V040 and P008 and roll back. On "1", dsOM is replaced by the queued
    ''' screen data, so the response shows the approved record.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strErrCode As String
            Dim dsTemp As New DataSet
            Dim dsTemp1 As New DataSet
            Dim dsTemp2 As New DataSet
            Dim strCode As String

            Dim strReturnval(2) As String
            Dim strRetval(2) As String

            Dim intFldCnt As Integer
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The passed ID is replaced by the same menu, user and date concatenation that
            ' FnConfirm used, so it still addresses the open connection.
            strUnqID = strMnuID & strUsrID & strLogDt

            strCode = dsOM.Tables(strTName).Rows(0).Item("Code")
            strScrMVal = strCode
            strScrDispVal = strCode

            With objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ConstTblLockNoWait)
                strTxnFlg = "Y"
                strRetval = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)
                If strRetval(0) = "1" Then
                    ' The approval result is a table whose row 0, column 0 holds the queued screen
                    ' XML. That XML is parsed into dsTemp, which becomes both dsOM and the base
                    ' for the update.
                    dsTemp1 = objTTDepr.FnXMLToDS(strRetval(1), "")
                    dsTemp = objTTDepr.FnXMLToDS(dsTemp1.Tables(0).Rows(0)(0), "")

                    dsOM = dsTemp.Copy
                    dsTemp2 = dsTemp.Copy

                    ' Starts at column 1 because column 0 is the payload itself. Each remaining
                    ' column of the queue row is added to dsTemp2 with its value; for example, a
                    ' queue row with the payload plus two further columns adds those two columns.
                    For intFldCnt = 1 To dsTemp1.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsTemp2, dsTemp1.Tables(0).Columns(intFldCnt).ToString, dsTemp1.Tables(0).Rows(0).Item(intFldCnt))
                    Next
                    ' The queued payload may already carry the flag columns. Here they are
                    ' overwritten instead of added, because FnAssignToDS would throw on a
                    ' duplicate name. SENDTOEDIT and REJECT are present whenever Approve is.
                    If Not (dsTemp2.Tables(0).Columns.Contains("Approve")) Then
                        ' DataTable column lookup by name ignores case when no two names differ
                        ' only by case, so the Contains test above also finds an "APPROVE" column.
                        FnAssignToDS(dsTemp2, "APPROVE", "Y")
                        FnAssignToDS(dsTemp2, "SENDTOEDIT", "N")
                    Else
                        dsTemp2.Tables(0).Rows(0).Item("Approve") = "Y"
                        dsTemp2.Tables(0).Rows(0).Item("SENDTOEDIT") = "N"
                    End If

                    If dsTemp2.Tables(0).Columns.Contains("REJECT") Then dsTemp2.Tables(0).Rows(0).Item("REJECT") = "N" Else FnAssignToDS(dsTemp2, "REJECT", "N")
                    ' The update writes the approved payload plus the queue columns and flags. The
                    ' approval counts as done, with P003, only when both this update and
                    ' FnDeleteUnAuth return "-1". Otherwise Err014 is reported and the work is
                    ' rolled back.
                    strRetval = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp2, StrErrMsg), AllowOverride)
                    If strRetval(0) = "-1" Then
                        If strRetval(0) = "-1" Then
                            strRetval = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                            If strRetval(0) = "-1" Then
                                strErrCode = "P003"
                            Else
                                strErrCode = "Err014"
                            End If
                        Else
                            strErrCode = "Err014"
                        End If
                    Else
                        strErrCode = "Err014"
                    End If
                ElseIf strRetval(0) = "2" Then
                    strErrCode = "P014"
                    strRetval(0) = "-1"
                ElseIf strRetval(0) = "3" Then
                    strErrCode = "P007"
                ElseIf strRetval(0) = "4" Then
                    strErrCode = "V040"
                ElseIf strRetval(0) = "5" Then
                    strErrCode = "P008"
                End If
            End With

            ' The chosen code's text is looked up in the user's language and appended once,
            ' whatever the outcome.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTTDepr.FNReadResource(strErrCode, strLang, "MSG"), "")
            If strRetval(0) = "-1" Then
                strReturnval(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                strReturnval(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            ' Element 1 is rebuilt from dsOM, which on status "1" is the queued record rather than
            ' the request.
            strReturnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return strReturnval
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a queued record for tag "R". objUnAuth.FnReject runs first; if it returns "0",
    ''' nothing is updated, Err006 is reported and the work is rolled back. Otherwise the record is
    ''' updated with REJECT "Y" and the modifier, and the update's status decides the outcome: "-1"
    ''' commits with P004, and anything else rolls back with Err006. The response is serialised from
    ''' dsOM, without the added columns.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsTemp1 As New DataSet
            Dim strCode As String
            Dim strReturnval(2) As String
            Dim intFldCnt As Integer

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUnqID = strMnuID & strUsrID & strLogDt
            strCode = dsOM.Tables(strTName).Rows(0).Item("Code")
            strScrMVal = strCode
            strScrDispVal = strCode
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ConstTblLockNoWait)
            strTxnFlg = "Y"

            strReturnval = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

            If strReturnval(0) <> "0" Then
                ' The flags go onto a copy, leaving dsOM as parsed for the response.
                dsTemp1 = dsOM.Copy
                FnAssignToDS(dsTemp1, "REJECT", "Y")
                FnAssignToDS(dsTemp1, "LSTMODDT", strLogDt)
                FnAssignToDS(dsTemp1, "LSTMODBY", strUsrID)
                strReturnval = objdal.FnSAM_sGeneral_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp1, StrErrMsg), AllowOverride)
            End If
            If strReturnval(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            strReturnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strReturnval
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole parsed screen as a draft for tags "NF" and "GF", in its own connection and
    ''' transaction. It reads strMnuID, strUsrID, strLogDt, strOprBrID and strTName as set by
    ''' FnSetToDB, so it expects to be reached through that method. An empty HDU_PK_ID inserts a new
    ''' draft; a non-empty one updates the draft with that key. "-1" commits with P005, and any
    ''' other status rolls back with P026.
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strReturnval(2) As String
            Dim strXMLDsDraft As String
            Dim strCode As String
            Dim strDraftKeyID As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The stored draft is the full data set as plain XML. FnChkRtnDS parses it back into
            ' dsOM when the draft is fetched with tag "G".
            strXMLDsDraft = objTTDepr.FnDSToXML(dsOM)
            strCode = dsOM.Tables(strTName).Rows(0).Item("Code")
            strScrMVal = strCode

            strScrDispVal = strCode
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ConstTblLockNoWait)
            strTxnFlg = "Y"
            strDraftKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            'Set draft : Start
            With objDrafts
                If strDraftKeyID = "" Then
                    strReturnval = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strScrDispVal, strXMLDsDraft, strUsrID, strLogDt)
                Else
                    strReturnval = .FnUpdateDraft(strUnqID, strDraftKeyID, strScrDispVal, strXMLDsDraft, strUsrID, strLogDt)
                End If
            End With
            'Set draft : End

            If strReturnval(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                'Upload Successfull. Draft Updated successfully.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")

                strReturnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                'Error occurred while saving Draft to Database. Please consult administrator"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                strReturnval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strReturnval
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table only and writes ItmVal into every row.
    ''' An empty ItmVal leaves the new column DBNull in all rows, and a name that already exists
    ''' makes the Add throw. Example: on a one-row table, FnAssignToDS(ds, "APPROVE", "N") yields an
    ''' APPROVE column holding "N". Returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intRes As Integer
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For intRes = 0 To DSet.Tables(0).Rows.Count - 1
                If Not (ItmVal = "") Then
                    DSet.Tables(0).Rows(intRes).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets the next value of the sequence named by strPurpose, optionally per branch, and returns
    ''' the Value column of the first row of the returned XML. With no table or no row the function
    ''' reaches its end and returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsComID As DataSet = New DataSet
            Dim dsGenID As DataSet = New DataSet
            Dim strProductCode As String

            dsComID = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If dsComID.Tables.Count > 0 Then
                If dsComID.Tables(0).Rows.Count > 0 Then
                    strProductCode = dsComID.Tables(0).Rows(0).Item("Value")
                    Return strProductCode
                End If
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers strCurVal to the sequence generator. When the returned Changed column is not "0", the
    ''' generator's Value is returned; otherwise the offered value comes back unchanged. Example:
    ''' offering "100" with Changed "0" returns "100". An empty result table makes the row access
    ''' throw.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsSetID As DataSet = New DataSet
            Dim dsSetIDval As DataSet = New DataSet
            Dim strSetID As String

            dsSetIDval = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If (dsSetIDval.Tables(0).Rows(0).Item("Changed") <> "0") Then
                strSetID = dsSetIDval.Tables(0).Rows(0).Item("Value")
            Else
                strSetID = strCurVal
            End If
            Return strSetID
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Second stage of the read path, on the connection that FnFetchFrmDB opened. For "V" and "M",
    ''' key validation runs first and its result is returned as is when it is "-1"; any other status
    ''' goes on to FnFetchDetls. "G", "U" and "H" read stored drafts or queued records through
    ''' FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strRetvalues(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    strRetvalues = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strRetvalues(0) <> "-1" Then
                        strRetvalues = FnFetchDetls(strUnqID, XMLStr)
                    End If

                Case "G", "U", "H"
                    strRetvalues = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return strRetvalues
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the record for view ("V") or modify ("M"). For "M" a pending version in the
    ''' unauthorized queue wins: when FnFetchFrmUnAuth returns "-1", FnChkRtnDS replaces dsOM with
    ''' it. The live record is read through FnSELSAMgeneral for "V", and for "M" when the queue
    ''' lookup or FnChkRtnDS left status "0". The final status picks the response. "-1" succeeds and
    ''' "6" appends P009 with status "0". Any other status gives "-1" for "M" and appends P019
    ''' otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Dim dsTemp1 As DataSet
        Dim dsTbl As DataTable
        Dim dsOMTemp As DataSet
        Dim strCode As String
        Dim TblOMTask, Tblcontrol As DataTable
        Dim dsForDraft As DataSet
        Dim strRecSend, strHSNpk As String
        Dim dsHiedStatus As DataSet
        Dim TblControlDef As DataTable
        Try
            Dim strReturnVal(2) As String
            Dim strRtvl(2) As String
            Dim strRetval(2) As String
            dsTemp1 = New DataSet
            dsForDraft = New DataSet
            dsTbl = New DataTable(strTName)
            TblControlDef = New DataTable("TBLCONTROLDEF")
            TblOMTask = New DataTable("TBLOMTASK")
            Tblcontrol = New DataTable("TBLCONTROL")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsForDraft = dsOM.Copy

            strCode = dsOM.Tables(strTName).Rows(0).Item("Code")
            strScrMVal = strCode
            strScrDispVal = strCode
            dsOMTemp = New DataSet
            TblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
            TblOMTask = dsOM.Tables("TBLOMTASK").Copy
            Tblcontrol = dsOM.Tables("TBLCONTROL").Copy

            If strOPRTN = "M" Then
                strRetval = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                If strRetval(0) = "-1" Then
                    strRetval = FnChkRtnDS(objTTDepr.FnXMLToDS(strRetval(1), ""), XMLstr, strOPRTN)
                End If
            End If

            If (strOPRTN = "M" And strRetval(0) = "0") Or (strOPRTN <> "M") Then
                strRetval = objdal.FnSELSAMgeneral(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("Code"), "")
                ' A non-"0" result is parsed, its first table is renamed ITEMDET and stored as
                ' attribute-format XML in TBLCONTROL GridDetails_GrdXml, and OprBrID is set from
                ' evBRID. The status is then normalised to "-1".
                If strRetval(0) <> "0" Then
                    dsTemp1 = objTTDepr.FnXMLToDS(strRetval(1), "")
                    dsTemp1.Tables(0).TableName = "ITEMDET"
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("GridDetails_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsTemp1)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                    strRetval(0) = "-1"

                    strRecSend = "Y"
                    strHSNpk = "N"

                    dsHiedStatus = New DataSet
                    ' Reads the code's current status row. When it is present, its SendToEdit,
                    ' LstModBy and LstModDt values replace the modified-status entity values sent
                    ' back to the screen.
                    strReturnVal = objdal.Func_SAM_sGeneralStat(strUnqID, dsOM.Tables("SAM_tGeneral").Rows(0).Item("Code"))
                    If strReturnVal(0) <> "0" Then
                        dsHiedStatus = objTTDepr.FnXMLToDS(strReturnVal(1), "")
                        If dsHiedStatus.Tables.Count > 0 Then
                            If dsHiedStatus.Tables(0).Rows.Count > 0 Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsHiedStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsHiedStatus.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsHiedStatus.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                        End If
                    End If
                End If
            End If

            ' Runs for every operation that reaches this point, updating the record-status entity
            ' values with the fetched or default flags before the response is serialised.
            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strRecSend, strHSNpk)

            ' Element 1 is filled before the status checks, so the "-1" case passes it straight
            ' through; the other cases serialise again after adding a message.
            strRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            If strRetval(0) = "-1" Then
                strReturnVal(0) = "-1"
                strReturnVal(1) = strRetval(1)
            ElseIf strRetval(0) = "6" Then
                strReturnVal(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                strReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                If strOPRTN = "M" Then
                    strReturnVal(0) = "-1"
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                End If
                strReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return strReturnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Queues Xmlstr in the unauthorized table under the current menu and strScrMVal, returning
    ''' "-1" on success and "0" when an insertion fails. For "MC", an existing entry for this menu
    ''' is updated in place with ModBy and ModDt. For other operations, and for "MC" with no entry
    ''' yet, a non-empty _ParentMnuId means the parent's entry is checked first and, if absent,
    ''' inserted with _ParentXML before the current one. Example: "MC" with no entry and parent "P1"
    ''' absent gives two inserts, "P1" first.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try

            Dim strRetval(2) As String
            Dim strReturnval(2) As String

            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    strReturnval = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" means no queued entry exists yet for this menu and code. Any other
                    ' result takes the update branch, whose FnUpdateUnAuth status is returned
                    ' without normalising.
                    If strReturnval(0) = "0" Then
                        If Not (_ParentMnuId = "") Then
                            strReturnval = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strReturnval(0) = "0" Then
                                'For Child Screen
                                'Inserting parent screen code with parent xml string and for the child screen with child xml string.
                                strReturnval = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                ' The child entry is inserted only after the parent insert
                                ' returned "-1". A failure at either step normalises element 0 to
                                ' "0".
                                If strReturnval(0) = "-1" Then
                                    strReturnval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If Not (strReturnval(0) = "-1") Then
                                        'Insertion has been failed in Table for UnAuthorized
                                        strReturnval(0) = "0"
                                    End If
                                Else
                                    'Insertion has been failed in Table for UnAuthorized
                                    strReturnval(0) = "0"
                                End If
                            Else
                                strReturnval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If Not (strReturnval(0) = "-1") Then
                                    'Insertion has been failed in Table for UnAuthorized
                                    strReturnval(0) = "0"
                                End If
                            End If
                        Else
                            '  For UnOrder Creation Screen
                            strReturnval = .FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If Not (strReturnval(0) = "-1") Then
                                'Insertion has been failed in Table for UnAuthorized
                                strReturnval(0) = "0"
                            End If
                        End If
                    Else
                        'Updating Unauthorized In case unAuthorized already exists"
                        strReturnval = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, "", Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If Not (_ParentMnuId = "") Then
                        'For Child Screen
                        strReturnval = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strReturnval(0) = "0" Then
                            strReturnval = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                            If strReturnval(0) = "-1" Then
                                strReturnval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If Not (strReturnval(0) = "-1") Then
                                    'Insertion has been failed in Table for UnAuthorized
                                    strReturnval(0) = "0"
                                End If
                            Else
                                'Insertion has been failed in Table for UnAuthorized
                                strReturnval(0) = "0"
                            End If
                        Else
                            strReturnval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If Not (strReturnval(0) = "-1") Then
                                'Insertion has been failed in Table for UnAuthorized
                                strReturnval(0) = "0"
                            End If
                        End If
                    Else
                        'For UnOrder Creation Screen
                        strReturnval = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                        If Not (strReturnval(0) = "-1") Then
                            'Insertion has been failed in Table for UnAuthorized
                            strReturnval(0) = "0"
                        End If
                    End If
                End If
            End With
            Return strReturnval
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads a stored draft ("G") or queued record ("U") by the HDU_PK_ID key from TBLCONTROLDEF,
    ''' and FnChkRtnDS turns a found payload into the new dsOM. An empty key gives status "0".
    ''' Whenever the final status is not "-1", V017 is appended and the response rebuilt, so a
    ''' missing key, a missing record and an empty payload all report the same validation message.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Dim dsTbl As DataTable
        Dim TblOMTask, Tblcontrol As DataTable
        Dim dsXMLDS1 As DataSet
        Dim TblControlDef As DataTable

        Try
            Dim strReturnDs(2) As String
            Dim strReturnVal(2) As String
            Dim dsHiedStatus As DataSet
            dsXMLDS1 = New DataSet
            dsTbl = New DataTable(strTName)
            TblControlDef = New DataTable("TBLCONTROLDEF")
            TblOMTask = New DataTable("TBLOMTASK")
            Tblcontrol = New DataTable("TBLCONTROL")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The branch ID is kept so that FnChkRtnDS and the "H" path can write it back into
            ' TBLCONTROL after dsOM is replaced.
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strReturnVal = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strReturnVal(0) = "-1" Then
                        strReturnVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturnVal(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strReturnVal = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strReturnVal(0) = "-1" Then
                        strReturnVal = FnChkRtnDS(objTTDepr.FnXMLToDS(strReturnVal(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' For "H" the request's control tables are copied so they can be attached to
                    ' the rebuilt data set below.
                    TblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    TblOMTask = dsOM.Tables("TBLOMTASK").Copy
                    Tblcontrol = dsOM.Tables("TBLCONTROL").Copy

                    If strReturnVal(0) = "-1" Then
                        ' Rebuilds dsOM from a result XML. Its first table becomes SAM_tGeneral
                        ' and the copied control tables are added. The table named "table" is
                        ' removed from the parsed set, and the parsed set's first table is then
                        ' stored as ITEMDET grid XML in GrdActDet_GrdXml.
                        dsXMLDS1 = objTTDepr.FnXMLToDS(strReturnVal(1), "")
                        dsTbl = dsXMLDS1.Tables(0).Copy
                        dsTbl.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dsTbl)
                        dsOM.Tables.Add(TblControlDef)
                        dsOM.Tables.Add(TblOMTask)
                        dsOM.Tables.Add(Tblcontrol)
                        dsOM.DataSetName = "DETAIL"
                        dsXMLDS1.Tables.Remove("table")
                        dsXMLDS1.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsXMLDS1)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")

                        '*****************FOR RecStat : Start *********************
                        If strReturnVal(0) = "-1" Then
                            dsHiedStatus = New DataSet

                            strReturnDs = objdal.Func_SAM_sGeneralStat(strUnqID, dsOM.Tables("SAM_tGeneral").Rows(0).Item("Code"))
                            If strReturnDs(0) <> "0" Then
                                dsHiedStatus = objTTDepr.FnXMLToDS(strReturnDs(1), "")
                                If dsHiedStatus.Tables.Count > 0 Then
                                    If dsHiedStatus.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsHiedStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsHiedStatus.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsHiedStatus.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                            End If
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")

                            strReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        '*****************FOR RecStat : END *********************
                    End If
                End If
            Else
                ' With an empty key, element 1 carries the request XML, which the message step
                ' below replaces.
                strReturnVal(0) = "0"
                strReturnVal(1) = XMLstr
            End If

            If strReturnVal(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                strReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strReturnVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns a stored payload into the working data set. DS row 0, column 0 holds screen XML. When
    ''' that parses to a non-empty table, dsOM is replaced by it, but HDU_PK_ID and OprBrID are
    ''' written back from the current request so the response keeps the caller's key and branch. The
    ''' status is then "-1", or "0" when the stored XML is empty. For "U" and "M" the status becomes
    ''' that of Func_SAM_sGeneralStat, and the modified-status entity values are refreshed. If DS
    ''' has no table or no row, element 0 stays Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim dsXMLDS As DataSet
        Try
            dsXMLDS = New DataSet
            Dim strHDUKeyID As String
            Dim retval(2) As String
            ' The request is parsed again only to recover its key and branch before dsOM is
            ' overwritten.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strHDUKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim XMLstrdraft As String = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(XMLstrdraft, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strHDUKeyID
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                            retval(0) = "-1"
                            If Oprtn = "U" Or Oprtn = "M" Then
                                Dim dsHiedStatus As New DataSet
                                retval = objdal.Func_SAM_sGeneralStat(strUnqID, dsOM.Tables("SAM_tGeneral").Rows(0).Item("Code"))
                                If retval(0) <> "0" Then
                                    dsHiedStatus = objTTDepr.FnXMLToDS(retval(1), "")
                                    If dsHiedStatus.Tables.Count > 0 Then
                                        If dsHiedStatus.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsHiedStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsHiedStatus.Tables(0).Rows(0).Item("LstModBy"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsHiedStatus.Tables(0).Rows(0).Item("LstModDt"))
                                        End If
                                    End If
                                End If
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            retval(0) = "0"
                        End If
                    Else
                        retval(0) = "0"
                    End If
                End If
            End If
            ' Element 1 is always rebuilt: from the replaced dsOM when a payload was loaded,
            ' otherwise from the re-parsed request.
            retval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return retval
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
