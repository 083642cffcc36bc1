Namespace OM_SysAdmin
''' <summary>
''' Screen handler for an upload-and-approve screen whose record key comes from the "SAM_tPurpose"
''' table. Each public entry point parses the incoming event XML into the shared fields below and
''' opens a connection keyed by strUnqID. It then returns a string array: element 0 carries a status
''' ("-1" marks success in these calls) and element 1 the rebuilt screen XML with messages. Because
''' state lives in fields, FnAssgnEvToStr must run before anything reads strUnqID, strConn, strOPRTN
''' or strMnuID.
''' </summary>
Public Class OM_FutureMarkingUpld

    Dim StrRet(2), StrLclRet(2), strXML As String
    Dim strScrID, strUsrID, strOPRTN, strMnuID As String
    Dim StringXml As String
    Dim strScrMVal As String  'Screen's main table value
    Dim strTblName, strConn As String
    Dim strUnqID, strPkid, StrMsgId, strDtTime, strscreenxml As String
    Dim ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' StrErrMsg collects messages through FuncAppendMessage. Because it is a field, messages
    ''' appended during one call remain on the instance and appear in the XML built by later calls.
    ''' </summary>
    Dim StrErrMsg As String = ("<ERRMSG></ERRMSG>")
    Dim dsobj As New DataSet
    Dim ds, dssel, dsun As New DataSet
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim str(2) As String
    Dim StrEffDt As String
    Dim StrMinsalary As String
    Dim StrNo_Times As String
    Dim StrTax_Per As String
    Dim strOptionType As String
    Dim StrCusId As String
    Dim strLang, strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim StrOprBrId As String
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet
    Dim StrCommitFld As String
    Dim dsRtn As New DataSet
    Dim dsDes As New DataSet
    Dim StrEdit As String
    Dim StrBrName As String
    Dim StrBrRefCode As String
    Dim StrBrManager As String
    Dim StrDesignation As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_FutureMarkingUpld
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_SysAdmin.BL_FutureMarkingUpld
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#Region " Method FetchFrmDB "
    ''' <summary>
    ''' Loads the queued, unauthorised copy of a record for modification. Only operation tag "U" has
    ''' a branch; any other tag leaves the Select with no Return, so the caller receives Nothing.
    ''' The Finally block closes the connection on every path, including the early Return inside the
    ''' branch.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsScrVal As DataSet
        Dim dsrec As New DataSet
        Dim ds As DataSet
        Dim i As Integer
        Dim StrOprId, StrScrOpr As String

        Try

            ' Must come first, because it sets strUnqID, strConn, strOPRTN and the other event
            ' fields that every following call reads.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsScrVal) 'Fn to assign the event values to local variables
            ' The overload with the schema fills ColnEntVar and the screen data set; the next
            ' overload fills dsrec from the same XML.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsScrVal, StrErrMsg, _ScrXmlSchema)  'To get the populated data
            objXMLMsg.FuncGetXMLString(XMLStr, dsrec, dsScrVal, StrErrMsg)  'To get the populated data
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrVal)  'Getting the Screen xml
            ' The serialiser escapes angle brackets inside values, and reversing only &gt; and
            ' &lt; restores markup nested in the screen XML. Other entities such as &amp; stay
            ' escaped.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' strScrMVal is the key used for the unauthorised queue: Purpose and DPurpose joined
            ' by a pipe, so "P1" and "D1" give "P1|D1". Row 0 must exist, or the indexing throws.
            strScrMVal = dsScrVal.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + dsScrVal.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN
                Case "U"
                    ' HDU_PK_ID from the control table identifies which queued entry to load.
                    strPkid = dsScrVal.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim str() As String
                    ' Element 1 is XML whose first table's first cell holds another XML document,
                    ' so it is converted twice: once to dsobj, then that cell to dsun.
                    str = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(str(1))


                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))

                    ' Runs before FuncSetXMLString so that anything it sets in ColnEntVar appears
                    ' in the returned XML.
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")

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
#End Region

#Region "FnSetToDB"
    ''' <summary>
    ''' Commits an approval ("A") or a rejection ("R") of an uploaded batch. Purpose, Valuedt,
    ''' Totrows, Totamt and DPurpose are taken from row 0 of SAM_tPurpose and passed to
    ''' FnInsertHdrDetl inside a ReadCommitted transaction. AllowOverride is not read.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim ds As DataSet
        Dim dsrec As New DataSet
        Dim strscrval As DataSet
        Dim StrBrName As String
        Dim StrRetLcl() As String
        Dim prdoptionType, strprdCode, strmsg, strmsgid, commitflg As String
        Dim i As Integer
        Dim StrOprId, StrScrOpr As String
        Dim str() As String
        Dim commitmsgstr, optionvalue, FromDate, ToDate, ValueDate, strProductType As String
        Dim purpose As String
        Dim totrows As String
        Dim totamt As String
        Dim dpurpose As String
        Dim refno As String
        Dim filepath As String


        Try

            FnAssgnEvToStr(XMLStr, ColnEntVar, strscrval) 'Fn to assign the event values to local variables

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, strscrval, StrErrMsg, _ScrXmlSchema)  'To get the populated data
            objXMLMsg.FuncGetXMLString(XMLStr, dsrec, strscrval, StrErrMsg)  'To get the populated data
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(strscrval)  'Getting the Screen xml
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = strscrval.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + strscrval.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            purpose = strscrval.Tables("SAM_tPurpose").Rows(0)("Purpose")
            ValueDate = strscrval.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            totrows = strscrval.Tables("SAM_tPurpose").Rows(0)("Totrows")
            totamt = strscrval.Tables("SAM_tPurpose").Rows(0)("Totamt")

            dpurpose = strscrval.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            ' For the FUTMRK menu the event's operation tag is replaced, so that menu never
            ' reaches the "R" branch.
            If strMnuID = "FUTMRK" Then
                strOPRTN = "A"
            End If

            Select Case strOPRTN

                Case "A"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' FnApprove runs inside the transaction just begun. Its element 0 selects the
                    ' message below: "2" gives P003, "3" gives P009, "4" gives P010 and "5" gives
                    ' P007.
                    str = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)

                    If strMnuID = "FUTMRK" Then
                        ' For FUTMRK the approval result is overridden, so the header insert runs
                        ' whatever FnApprove reported.
                        str(0) = "1"
                    End If

                    If str(0) = "1" Then ''Returned by FnApprove 
                        ' On success the unauthorised entry is deleted in the same transaction, so
                        ' the insert and the queue removal commit together. A failed insert rolls
                        ' back both, including any work FnApprove did.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, purpose, ValueDate, dpurpose, totrows, totamt, strOPRTN)
                        If StrRet(0) = "-1" Then

                            StrRetLcl = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        If StrRet(0) = "-1" Then
                            commitmsgstr = StrRet(1)
                            commitflg = "Inserted and Approved"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", commitflg)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, strscrval, StrErrMsg)
                            Return StrRet
                        Else
                            strmsgid = "V082"
                        End If

                    ElseIf str(0) = "2" Then
                        strmsgid = "P003"
                        '' Returned by FnApprove Unauthorized record already present
                    ElseIf str(0) = "3" Then
                        strmsgid = "P009"
                        '' Returned by FnApprove upload in progress
                    ElseIf str(0) = "4" Then
                        strmsgid = "P010"
                        '' Returned by FnApprove Another user is Modifing or deleting the same record. Try again later.
                    ElseIf str(0) = "5" Then
                        strmsgid = "P007"
                    End If
                    ' When the code is not "1", this method wrote nothing itself, and the commit
                    ' closes the transaction FnApprove ran in.
                    If str(0) <> "1" Then objDATxn.FuncCommitTransaction(strUnqID)

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strmsgid, "PROCESS", objTheDll.FNReadResource(strmsgid, strLang))

                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' The reject call runs in the same transaction. Only the status of the header
                    ' insert below decides whether it commits or rolls back.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, purpose, ValueDate, dpurpose, totrows, totamt, strOPRTN)
                    ' Both branches append P020; only the commit or rollback and element 0 differ,
                    ' so callers must test element 0 to know the outcome.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTheDll.FNReadResource("P020", strLang))
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTheDll.FNReadResource("P020", strLang))
                    End If

            End Select

            ' Reached after a rejection, after approval outcomes other than a committed insert,
            ' and for operation tags other than "A" or "R". Element 0 keeps whatever StrRet last
            ' held.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, strscrval, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Any exception rolls back the open transaction before rethrowing; Finally then closes
            ' the connection.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

    '*********************************************************************************************************************
    '                              Fn to call the screen level events
    '*********************************************************************************************************************

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        ' Dispatches button clicks by ctrlname. BTNBtnView checks the value date, then validates
        ' the data and writes each validation message to file filnm. BTNBtnUpload places the
        ' screen, and optionally its parent, in the unauthorised queue that FnSetToDB later
        ' approves or rejects. Eventname and AllowOverride are not read. The returned strreturn is
        ' a field, so for an unmatched ctrlname the caller gets whatever it last held.
        Dim strCurbal, strFlxAccount_Creation, strPrdType, strscrmodval, strMsgId, strclass, strqry, strerrcode, strerrdesc, strsdbexists, strxmlstring, stractstatus, stractstatusdesc, strrbiresp, strSchemeException, strini As String
        Dim dsin As DataSet
        Dim dsout As DataSet
        Dim dsrec As New DataSet
        Dim CompletePath, strDebitValidation, strCreditValidation As String
        Dim objIO As System.IO.FileInfo
        Dim strmsgxml As String
        Dim insert As Integer
        Dim strvalidatedur, strdenominationname As String
        Dim strXmlStr, xmlstring As String
        Dim strError, StrDepAmount, strWithdrawAmount As String
        Dim dsSchemeException As New DataSet

        Dim dsScrVal As DataSet
        Dim countThat, actualcount, count, Coun As Integer
        Dim tmppath, strerrorcode, msgdesc As String
        Dim strsplt, lineread, lineread1
        Dim dspapercash As DataSet
        Dim dstot As New DataSet
        Dim strvalbr As String
        Dim strde As String

        'For Denomination
        Dim stramt As String
        Dim strQty As String
        Dim stramttot As String
        Dim strsno As String
        Dim nn As Integer
        Dim valuedt As String
        Dim totalamt As String
        Dim totalqty As String
        Dim urm As String
        Dim strTblName As String


        Try

            FnAssgnEvToStr(xmlstr, ColnEntVar, dsin) 'Fn to assign the event values to local variables
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsin, StrErrMsg, _ScrXmlSchema)  'To get the populated data
            objXMLMsg.FuncGetXMLString(xmlstr, dsrec, dsin, StrErrMsg)  'To get the populated data
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsin)  'Getting the Screen xml

            valuedt = dsin.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
            ' Only the View branch unescapes strscreenxml, so Upload queues it with &gt; and &lt;
            ' still escaped.
            strScrMVal = dsin.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + dsin.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case ctrlname


                Case "BTNBtnView"

                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")


                    ' An element 0 of "0" means the value date failed the check. The method then
                    ' returns at once with V002 naming "Value Date" and element 0 "0".
                    StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, valuedt)

                    If StrLclRet(0) = "0" Then
                        urm = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", urm)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsin, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' FnValidationchk receives the unescaped screen XML. "-1" means no errors;
                    ' otherwise element 1 is XML whose first table holds one row per error in
                    ' column "Msg".
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID, strUsrID, strDtTime)

                    If strreturn(0) = "-1" Then
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsin, StrErrMsg)
                        ''create a file and place the samefile under xml folder
                    Else
                        Dim objfileOpen As System.IO.FileStream = Nothing

                        ' Deleting and recreating leaves an empty file, so each View run writes
                        ' only the current errors. The empty Using block closes the handle at once
                        ' so AppendText can reopen the file.
                        If System.IO.File.Exists(filnm) Then
                            System.IO.File.Delete(filnm)
                        End If

                        If Not System.IO.File.Exists(filnm) Then
                            objfileOpen = System.IO.File.Create(filnm)

                            Using objfileOpen
                            End Using

                        End If

                        Dim err As Integer
                        Dim dserr As DataSet
                        Dim n As Integer
                        Dim str As String
                        Dim objStreamWriter As System.IO.StreamWriter

                        dserr = objTheDll.FnXMLToDS(strreturn(1))

                        ' When the error table is empty, err stays 0, the loop writes nothing and
                        ' the count parameter is "0".
                        If dserr.Tables(0).Rows.Count > 0 Then
                            err = dserr.Tables(0).Rows.Count
                        End If

                        ' The error count fills the V002 parameter, and each message is then added
                        ' after "\n". With 3 rows the count is "3" and three "Message:" parts
                        ' follow. Visual Basic strings have no escapes, so "\n" is added as two
                        ' literal characters.
                        urm = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(err.ToString, objTTDepr.FNReadResource("V002", strLang))


                        If System.IO.File.Exists(filnm) Then
                            For n = 0 To err - 1

                                urm = urm + "\n" + "Message:" + dserr.Tables(0).Rows(n).Item("Msg")

                                str = "Message:" + dserr.Tables(0).Rows(n).Item("Msg")
                                ' Each pass opens, appends one line and closes the writer, so the
                                ' file ends with one "Message:" line per error row.
                                objStreamWriter = System.IO.File.AppendText(filnm)
                                objStreamWriter.WriteLine(str)
                                objStreamWriter.Close()
                            Next

                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", urm)
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsin, StrErrMsg)
                    End If

                Case "BTNBtnUpload"


                    ' Queued entries are inserted with an empty display field.
                    StrDispFld = ""

                    ' When ParentMnuId is set and FnFetchFrmUnAuth returns "0", the parent is
                    ' queued first with _ParentXML. The screen itself is queued under strMnuID
                    ' only if that insert returns "-1". Any other fetch result skips the parent
                    ' and queues the screen alone.
                    If _ParentMnuId <> "" Then
                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        If strreturn(0) = "0" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                If Not strreturn(0) = "-1" Then
                                    ' The local strTblName marks a failed insert. strreturn still
                                    ' holds the failing status, and that status is what the caller
                                    ' receives.
                                    strTblName = "0"
                                End If
                            Else
                                strTblName = "0"
                            End If
                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                strTblName = "0"
                            End If

                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            strTblName = "0"
                        End If

                    End If

                    ' Element 1 becomes the screen XML with messages, while element 0 keeps the
                    ' status of the last queue insert.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsin, StrErrMsg)
            End Select


            Return strreturn

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "FnExportTxt"
    ''' <summary>
    ''' Passes the export straight to the data layer. FnAssgnEvToStr is not called here, so strUnqID
    ''' and strConn must already have been set by an earlier call on this instance. Any exception is
    ''' swallowed after closing the connection, and Nothing is returned, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function FnExport(ByVal XMLStr As String, ByVal strPrdType As String, ByVal Menuid As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim dsScrVal As DataSet
        Dim ds As New DataSet
        Try
            objDATxn.FuncCreateConnection(strUnqID, strConn)


            StrRet = objdal.FnExport(XMLStr, strPrdType, Menuid, strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
            Return StrRet

        Catch ex As Exception
            objDATxn.FuncCloseConnection(strUnqID)
            Return Nothing
        End Try

    End Function
#End Region

    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function

    ''' <summary>
    ''' Builds the opening screen and defaults Valuedt in row 0 of SAM_tPurpose to the EVBUSNSDT
    ''' entry of ColnEntVar. It opens no connection and does not call FnAssgnEvToStr. The local
    ''' StrRet shadows the field, so the shared result array is left alone.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsScr As New DataSet
            Dim dsObj As New DataSet
            Dim dsrec As New DataSet
            Dim StrRet(2) As String
            dsScr.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsrec, dsScr, StrErrMsg)
            ' ColnEntVar must already hold EVBUSNSDT, which the schema overload above fills from
            ' the incoming XML.
            dsScr.Tables("SAM_tPurpose").Rows(0).Item("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of sequence strPurpose for branch strBrID without storing it back,
    ''' unlike FnSetAutoNum. Returns column "Value" of the first row, or Nothing when the result has
    ''' no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)


        Dim ds As New DataSet
        Dim dsRes As New DataSet
        Try
            Dim strRes As String
            With objSeqGen
                'Get Next Seq ,,Customer Seq refers to seq name which is to be used
                ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))    'Next Customer Id will be returned if Avialable

                If ds.Tables(0).Rows.Count > 0 Then
                    strRes = ds.Tables(0).Rows(0).Item("Value")


                    Return strRes
                Else

                    Exit Function
                End If
            End With


        Catch ex As Exception
            Throw
        Finally
        End Try


    End Function

    ''' <summary>
    ''' Copies the event fields from row 0 of the first event table into the shared fields and
    ''' returns the screen data through DS. strUnqID is user, screen and date-time joined with all
    ''' spaces removed, so "U1", "S1" and "10 30" give "U1S11030". Every call made while handling
    ''' one event uses that key to name its connection and transaction. The Coln parameter is not
    ''' touched.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsevnt As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsevnt, DS, StrErrMsg)
            strScrID = dsevnt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsevnt.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsevnt.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsevnt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsevnt.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsevnt.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsevnt.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsevnt.Tables(0).Rows(0).Item("evBrId")

            ' The connection string comes from configuration on every event, so strConn is
            ' refreshed before FuncCreateConnection uses it.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column ItmName to SAM_tBrMst and sets it to ItmVal on each row. The row count
    ''' comes from Tables(0), so SAM_tBrMst must be the first table. Adding a column name that
    ''' already exists throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1

                DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets the next sequence value, then calls SetNextValue to store it. When the response's
    ''' "Changed" column is not "0", the value from that response is returned instead of the one
    ''' first read. It returns Nothing when there is no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)


        Dim ds As New DataSet
        Dim dsRes As New DataSet
        Try
            Dim strRes As String
            With objSeqGen
                'Get Next Seq ,,Customer Seq refers to seq name which is to be used
                ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))    'Next Customer Id will be returned if Avialable
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strRes = ds.Tables(0).Rows(0).Item("Value")
                        'Update the Latest Sequence into the table after getting the same.
                        dsRes = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strRes, strPurpose, "", strBrID))
                        If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strRes = dsRes.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strRes
                    End If
                End If

            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#Region " Help Consol "
    ''' <summary>
    ''' Parses the event XML into the shared ds field, then returns the list for strPurpose from
    ''' objsys as XML, passing empty header and column collections. The BSOPR and CY cases are
    ''' empty, so every purpose takes the same path. Clearing dsList in Finally happens after the
    ''' result string is built, so it does not change the return value.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim clnColn As New Collection
        Dim strHdrString As New Collection
        Dim StrOutXML As String
        Dim StrRet() As String
        Dim dsList As New DataSet
        Dim Key As Object
        Dim VarKey As String

        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds) 'Fn to assign the event values to local variables
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)  'To get the populated data

            Select Case strPurpose


                Case "BSOPR"


                Case "CY"

            End Select

            ' FuncInitComp runs on objsys before each list request.
            objsys.FuncInitComp()
            dsList = objsys.FnRtnListItem(strUnqID, strPurpose, strHdrString, clnColn)
            StrOutXML = objTheDll.FnDSToXML(dsList)
            Return StrOutXML
        Catch ex As Exception
            Throw
        Finally
            dsList = Nothing
        End Try
    End Function
#End Region

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value makes BTNBtnUpload queue the parent record before the screen itself.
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
    ''' The XML queued for the parent menu in BTNBtnUpload.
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
    ''' Passed to FuncGetXMLString to shape the screen data set, so it must be set before any event
    ''' method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

End Class
End Namespace
