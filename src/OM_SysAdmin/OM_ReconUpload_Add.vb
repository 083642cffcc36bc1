Imports System.Data
Imports WELNONO.BL_SysAdmin
Imports CBSGen = WELNONO.DAL_WELNONO.clsWELNONO
Imports System.Data.SqlClient
Namespace OM_SysAdmin
''' <summary>
''' Each of FnFetchFrmDB, FnSetToDB and FnCallFrmUIEvent first calls FnAssgnEvToStr to fill the
''' shared event fields (user, menu, operation tag, branch, unique id, connection string) from the
''' request XML. It then opens a connection keyed by strUnqID and closes that connection in Finally.
''' These fields are instance state, so one instance serves one request at a time. In these methods
''' a status element of "-1" means success and element 1 carries the response XML.
''' </summary>
Public Class OM_ReconUpload_Add
    ''' <summary>
    ''' Three-element array (indices 0 to 2) returned by FnFetchFrmDB and FnSetToDB. Index 0 is the
    ''' status code and index 1 is the screen XML with messages. Assigning another method's array to
    ''' it replaces the reference rather than copying values.
    ''' </summary>
    Private StrRet(2) As String
    Private StrLclRet(2) As String
    Private strXML As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private StringXml As String
    Private strScrMVal As String
    Private strTblName As String
    Private strConn As String
    Private strUnqID As String
    Private strPkid As String
    Private StrMsgId As String
    Private strDtTime As String
    Private strscreenxml As String
    Private ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Messages are added only by reassigning the result of FuncAppendMessage. No method here
    ''' resets it to the empty element, so messages appended during one call are still present in
    ''' later calls on the same instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private dsobj As New DataSet
    Private ds As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private TxnFlag As Boolean
    Private StrBrid As String
    Private str(2) As String
    Private StrEffDt As String
    Private StrMinsalary As String
    Private StrNo_Times As String
    Private StrTax_Per As String
    Private strOptionType As String
    Private StrCusId As String
    Private strLang As String
    Private strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private StrOprBrId As String
    Private StrDispFld As String
    Private dsStat As New DataSet
    Private StrRetLcl(2) As String
    Private Ret(2) As String
    Private dsDesc As New DataSet
    Private StrCommitFld As String
    Private dsRtn As New DataSet
    Private dsDes As New DataSet
    Private StrEdit As String
    Private StrBrName As String
    Private StrBrRefCode As String
    Private StrBrManager As String
    Private StrDesignation As String
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdal As New WELNONO.DAL_SysAdmin.DAL_ReconUpload_Add
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objbl As New WELNONO.BL_SysAdmin.BL_ReconUpload_Add
    Private objadd As New DAL_Address
    Private objsys As New CBSGen
    Private strreturn() As String
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Acts only when the operation tag is "U". It loads the pending unauthorised record whose key
    ''' is in TBLCONTROLDEF.HDU_PK_ID and returns its stored screen data with status "-1". For any
    ''' other tag the Select matches nothing, the function ends without a Return, and VB returns
    ''' Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DSDBVal As New DataSet
            Dim DSSCR As DataSet
            Dim ds2 As DataSet
            Dim strunval As String
            Dim intun As Integer
            Dim StrUN As String
            Dim strundt As String
            Dim retstr() As String
            ' Must run before anything else here, because strUnqID, strConn, strOPRTN, strLang and
            ' StrOprBrId are all set by it.
            FnAssgnEvToStr(XMLStr, ColnEntVar, DSSCR)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSSCR, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, DSDBVal, DSSCR, StrErrMsg)
            ' The connection is identified by strUnqID. Every later data-access call passes the
            ' same id, and the Finally block closes it even when an exception is rethrown.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(DSSCR)
            ' Turns entity-escaped angle brackets back into literal characters, so markup held as
            ' text inside a column becomes real markup in strscreenxml. Other entities such as
            ' &amp; are left unchanged.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Builds the record key as Purpose and DPurpose joined by a pipe. For example, "P1"
            ' and "Salaries" give "P1|Salaries". The same key is passed to the unauthorised-record
            ' calls in FnSetToDB and FnCallFrmUIEvent.
            strScrMVal = DSSCR.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + DSSCR.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case "U"
                    strPkid = DSSCR.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' The second element of the lookup result is XML.
                    retstr = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(retstr(1), "")
                    ' The first cell of that XML's first table is itself an XML document. This
                    ' second parse unwraps it into the stored screen dataset.
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    ' The response is built from the stored record (dsun), not from the incoming
                    ' screen data.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    Return StrRet

            End Select
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles approval ("A") and rejection ("R") of a pending record. Each case runs inside one
    ''' ReadCommitted transaction on the connection keyed by strUnqID. Either case appends a process
    ''' message to StrErrMsg and returns status plus the incoming screen XML. Other operation tags
    ''' skip the Select and just return the screen XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim strerMsg As String
            Dim DSDBVal As New DataSet
            Dim DSSCR As DataSet
            Dim strtotamt As String
            Dim ds2 As DataSet
            Dim unval() As String
            Dim strpurpose As String
            Dim strunval As String
            Dim intun As Integer
            Dim strpurposeDesc As String
            Dim StrUN As String
            Dim strundt As String
            Dim valuedt As String
            Dim strtotrows As String
            Dim retstr() As String
            FnAssgnEvToStr(XMLStr, ColnEntVar, DSSCR)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSSCR, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, DSDBVal, DSSCR, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(DSSCR)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Uses the same Purpose|DPurpose key form as FnFetchFrmDB, so approve and reject
            ' address the record stored under that key.
            strScrMVal = DSSCR.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + DSSCR.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            strpurpose = DSSCR.Tables("SAM_tPurpose").Rows(0)("Purpose")
            valuedt = DSSCR.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strtotrows = DSSCR.Tables("SAM_tPurpose").Rows(0)("Totrows")
            strtotamt = DSSCR.Tables("SAM_tPurpose").Rows(0)("Totamt")
            strpurposeDesc = DSSCR.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' The return code decides the path. "1" continues with the header insert, data
                    ' insert and deletion of the pending record. "2" to "5" only select a message
                    ' code.
                    unval = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    StrRet(0) = unval(0)
                    If unval(0) = "1" Then
                        ' This replaces StrRet with the header-insert result, discarding the
                        ' approval code copied into StrRet(0) just above.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strpurpose, valuedt, strpurposeDesc, strtotrows, strtotamt, strOPRTN)
                        If StrRet(0) = "-1" Then
                            unval = objdal.FnInsertBankrecon(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            retstr = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            ' Commits only when both the data insert and the removal of the
                            ' pending record report "-1". Otherwise everything since
                            ' FuncBeginTransaction is rolled back and the status becomes "0". For
                            ' example, if the insert returns "-1" but the delete returns "0", the
                            ' status is "0" and message V082 follows.
                            If unval(0) = "-1" And retstr(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                StrRet(0) = "0"
                            End If
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        ' When the header insert failed, StrRet(0) already holds its non "-1"
                        ' code, and when the later steps failed it was set to "0", so either way
                        ' this picks V082. Only the full success path yields P003.
                        If StrRet(0) = "-1" Then
                            strerMsg = "P003"
                        Else
                            strerMsg = "V082"
                        End If
                    ElseIf unval(0) = "2" Then
                        strerMsg = "P003"
                    ElseIf unval(0) = "3" Then
                        strerMsg = "P009"
                    ElseIf unval(0) = "4" Then
                        strerMsg = "P010"
                    ElseIf unval(0) = "5" Then
                        strerMsg = "P007"
                    End If
                    ' Code "2" is the only non-"1" result that commits, keeping the approval
                    ' step's own work. It reports P003 like a completed approval.
                    If unval(0) = "2" Then objDATxn.FuncCommitTransaction(strUnqID)
                    ' The message text is read from resources by code and language, then appended
                    ' to the shared StrErrMsg.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strerMsg, "PROCESS", objTheDll.FNReadResource(strerMsg, strLang, "MSG"), "")
                  
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' Rejection must succeed first. Only then is the header row written, with
                    ' strOPRTN "R" passed along so the same insert routine serves both cases.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strpurpose, valuedt, strpurposeDesc, strtotrows, strtotamt, strOPRTN)
                    Else
                        ' On failure the reject result becomes the returned status. This is an
                        ' array reference assignment, so StrRet and StrLclRet now share one array.
                        StrRet = StrLclRet
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If
            End Select
            ' The response carries the incoming screen dataset plus every message appended so far.
            ' StrRet(0) holds the status chosen above.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSSCR, StrErrMsg)
            Return StrRet
        Catch ex As Exception

            ' Any exception rolls back before rethrowing. The bare Throw keeps the original stack
            ' trace.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on the clicked control. BTNBtnView validates the value date and the screen rows,
    ''' writing failing rows to the file named by filnm. BTNBtnUpload stores the screen data inside
    ''' one transaction. It returns the array held in the strreturn field or the local StrLclRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim DSScr As DataSet
            Dim DsDB As New DataSet
            Dim DSSCr1 As DataSet
            Dim valuedt As String
            Dim Errstr As String
            ' This local hides the StrEdit field. It starts as Nothing and is set to "0" only on a
            ' failed insert, so the commit test in the upload branch succeeds unless some step set
            ' it.
            Dim StrEdit As String
            Dim strfilechk As String
            Dim strincorefilechk As String
            Dim file As IO.FileStream
            Dim sw As IO.StreamWriter
            Dim ctr As Integer
            Dim count As Integer
            FnAssgnEvToStr(xmlstr, ColnEntVar, DSScr)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DSScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, DsDB, DSScr, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(DSScr)
            valuedt = DSScr.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strScrMVal = DSScr.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + DSScr.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case ctrlname
                Case "BTNBtnView"
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    ' A result of "0" stops processing with validation message V002, filled with
                    ' the parameter "Value Date". The status returned is "0".
                    StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, valuedt)
                    If StrLclRet(0) = "0" Then
                        Errstr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", Errstr, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSScr, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' A result of "-1" means no failing rows. Any other code means strreturn(1)
                    ' holds XML listing the failing rows.
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                    If strreturn(0) = "-1" Then
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSScr, StrErrMsg)
                    Else
                        ' Any old file is deleted and a new empty one created. The Using block
                        ' disposes the creation stream at once, so AppendText below can open the
                        ' file for each row.
                        file = Nothing
                        If IO.File.Exists(filnm) Then
                            IO.File.Delete(filnm)
                        End If
                        If Not IO.File.Exists(filnm) Then
                            file = IO.File.Create(filnm)
                            Using file
                            End Using
                        End If
                        DSSCr1 = objTheDll.FnXMLToDS(strreturn(1), "")
                        ' When no rows come back, count keeps its Integer default of 0. The loop
                        ' then does not run, and the message parameter is "0".
                        If DSSCr1.Tables(0).Rows.Count > 0 Then
                            count = DSSCr1.Tables(0).Rows.Count
                        End If
                        Errstr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(count.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                        If IO.File.Exists(filnm) Then
                            For ctr = 0 To count - 1
                                ' "\n" here is the two characters backslash and n, not a newline,
                                ' because VB string literals have no escape sequences.
                                Errstr = Errstr + "\n" + "TransactionDt:" + DSSCr1.Tables(0).Rows(ctr)("TransactionDt") + "|" + "Brid:" + DSSCr1.Tables(0).Rows(ctr)("BrID")
                                ' Each failing row adds one line to the file. For rows (T1, B1)
                                ' and (T2, B2) the file ends with "TransactionDt:T1|Brid :B1" and
                                ' "TransactionDt:T2|Brid :B2".
                                strincorefilechk = "TransactionDt:" + DSSCr1.Tables(0).Rows(ctr)("TransactionDt") + "|" + "Brid :" + DSSCr1.Tables(0).Rows(ctr)("BrID")
                                ' A writer is opened and closed for every row, so no file handle
                                ' stays open between iterations or after an exception in a later
                                ' row.
                                sw = IO.File.AppendText(filnm)
                                sw.WriteLine(strincorefilechk)
                                sw.Close()
                            Next
                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", Errstr, "")
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSScr, StrErrMsg)
                    End If
                Case "BTNBtnUpload"
                    StrDispFld = ""
                    ' All inserts below share this transaction. It is committed or rolled back
                    ' once, at the end of the branch.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' With a parent menu set, the data goes to unauthorised storage rather than
                    ' straight to the target insert. Without one, it is inserted directly through
                    ' FnInsertBankrecon.
                    If Not _ParentMnuId = "" Then
                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        ' When the parent lookup returns "0", the parent XML is stored under the
                        ' parent menu first. Only if that succeeds is this screen's record stored
                        ' under its own menu. Both inserts use the same Purpose|DPurpose key.
                        If strreturn(0) = "0" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                If Not strreturn(0) = "-1" Then
                                    StrEdit = "0"
                                End If
                            Else
                                StrEdit = "0"
                            End If

                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                StrEdit = "0"
                            End If
                        End If
                    Else
                        ' The entity replacement runs only on this branch. The unauthorised copies
                        ' stored above keep whatever escaping FnDSToXML produced.
                        strscreenxml = Replace(strscreenxml, "&gt;", ">")
                        strscreenxml = Replace(strscreenxml, "&lt;", "<")
                        strreturn = objdal.FnInsertBankrecon(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            StrEdit = "0"
                        End If
                    End If
                    If StrEdit = "0" Then
                        objDATxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' Element 1 is replaced by the screen XML and messages. Element 0 keeps the
                    ' code of the last insert called.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSScr, StrErrMsg)

            End Select
            Return strreturn
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)


    End Function
    ''' <summary>
    ''' Unlike the other entry points, this one neither calls FnAssgnEvToStr nor opens a connection.
    ''' It only parses the request and returns it with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsScr As New DataSet
            Dim DsDb As New DataSet
            Dim DS As New DataSet
            Dim RetStr(2) As String
            DsScr.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DsScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, DsDb, DsScr, StrErrMsg)
            ' The value date is pre-filled from the EVBUSNSDT entry of the collection that
            ' FuncGetXMLString filled. This needs SAM_tPurpose to have at least one row.
            DsScr.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            RetStr(0) = "-1"
            RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsScr, StrErrMsg)
            Return RetStr
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns the "Value" column of the first row produced by GetNextValue for the given purpose
    ''' and branch. When there are no rows, the function ends without a Return and gives Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strval As String
        Dim NewSeq As DataSet
        Dim ChkSeq As DataSet
        Try
            NewSeq = New DataSet
            ChkSeq = New DataSet

            With objSeqGen
                NewSeq = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If NewSeq.Tables(0).Rows.Count > 0 Then
                    strval = NewSeq.Tables(0).Rows(0)("Value")
                    Return strval
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the event values from the first row of the first table that FuncGetXMLString produces,
    ''' and also loads the connection string from configuration.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim Dset As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Dset, DS, StrErrMsg)
            strScrID = Dset.Tables(0).Rows(0)("evScrId")
            strUsrID = Dset.Tables(0).Rows(0)("evUsrId")
            strLang = Dset.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = Dset.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = Dset.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = Dset.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = Dset.Tables(0).Rows(0)("evDateTime")
            ' The unique id depends on the three fields assigned above, so it must follow them.
            ' For example, user "U1", screen "S2" and time "X 9" give "U1S2X9" after spaces are
            ' removed.
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = Dset.Tables(0).Rows(0)("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to SAM_tBrMst and writes ItmVal into it for every row.
    ''' DataColumnCollection.Add throws when a column of that name already exists, so each name can
    ''' be added only once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim int As Integer
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For int = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(int)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Reads the next sequence value and then writes it back through SetNextValue. If the check
    ''' result's Changed column is anything but "0", the value returned by that call is used
    ''' instead. It gives Nothing when the first lookup yields no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strval As String
        Dim NewSeq As DataSet
        Dim ChkSeq As DataSet
        Try
            NewSeq = New DataSet
            ChkSeq = New DataSet
            With objSeqGen
                NewSeq = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If NewSeq.Tables.Count > 0 Then
                    If NewSeq.Tables(0).Rows.Count > 0 Then
                        strval = NewSeq.Tables(0).Rows(0)("Value")
                        ChkSeq = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strval, strPurpose, "", strBrID), "")
                        If ChkSeq.Tables(0).Rows(0)("Changed") <> "0" Then
                            strval = ChkSeq.Tables(0).Rows(0)("Value")
                        End If
                        Return strval
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Fills the shared event fields from strxml into the ds field and asks the general component
    ''' for the list. The two collections are passed empty. The result is returned as XML text.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim strValDs As String
        Dim Dpurpose As New Collection
        Dim Vpurpose As New Collection
        Dim ResDs As New DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select
            objsys.FuncInitComp()
            ResDs = objsys.FnRtnListItem(strUnqID, strPurpose, Vpurpose, Dpurpose)
            strValDs = objTheDll.FnDSToXML(ResDs)
            Return strValDs
        Catch ex As Exception
            Throw
        Finally
            ' Clearing ResDs here does not affect the returned string, which was already
            ' serialised.
            ResDs = Nothing
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, BTNBtnUpload stores data as unauthorised records under both this parent menu
    ''' and the screen's own menu, instead of inserting it directly.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' Stored unchanged as the parent's unauthorised record in BTNBtnUpload, when no record was
    ''' found for the parent menu.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every FuncGetXMLString call here that fills ColnEntVar. It must be set before any
    ''' entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
End Namespace
