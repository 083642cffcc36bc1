Option Strict Off
Imports System.Data.SqlClient
Imports System.Data
Imports WELNONOFRW.FRW.TTType
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports TTDataAccess
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONO.BL_SysAdmin
Imports System.IO
Namespace OM_SysAdmin
    ''' <summary>
    ''' Handles this screen's XML requests: the main entry points first call FnAssgnEvToStr to copy
    ''' the common event row (screen, user, language, operation tag, menu, business date, timestamp,
    ''' branch) into shared fields and build strUnqID, then split the entity and grid parts out of
    ''' the XML and open a connection keyed by strUnqID, closing it before returning or rethrowing.
    ''' FnCallFrmUIEvent validates uploaded rows on view and queues the screen XML with objuna on
    ''' upload, optionally under a parent menu. FnSetToDB then approves or rejects that queued entry
    ''' inside a transaction and writes header and detail through objdal. Results are string arrays
    ''' whose element 0 is a status ("-1" for success) and element 1 the screen XML with appended
    ''' messages. Because all state lives in instance fields, FnValidationFilepath depends on
    ''' strUnqID and strConn set by an earlier call on the same instance.
    ''' </summary>
    Public Class OM_NHBClaim
        ''' <summary>
        ''' Three-slot result array (indices 0 to 2); slot 0 carries the status code and slot 1 the
        ''' returned XML.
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
        ''' <summary>
        ''' Key that identifies this request's connection and transaction in objDATxn; set by
        ''' FnAssgnEvToStr from user, screen and timestamp.
        ''' </summary>
        Private strUnqID As String
        Private strPkid As String
        Private StrMsgId As String
        Private strDtTime As String
        Private strscreenxml As String
        ''' <summary>
        ''' Entity values parsed by FuncGetXMLString; the same array is read back by
        ''' FuncSetXMLString and FnRtnEntColValue when building replies.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' Message container that FuncAppendMessage grows; it is an instance field and is not reset
        ''' here, so messages appended in one call are still present in later calls on the same
        ''' instance.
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
        ''' <summary>
        ''' When not empty, an upload also queues a parent entry under this menu, using _ParentXML
        ''' as its content.
        ''' </summary>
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
        Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
        Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objDraft As New DAL_Draft
        Private objXMLMsg As New clsXMLMessage
        Private objSeqGen As New DAComCon_SeqCreator
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objdal As New DAL_NHBClaim
        Private objBSGen As New WELNONOGEN.clsWELNONOGEN
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objDATxn As New DAComCon
        Private objbl As New BL_NHBClaim
        Private objadd As New DAL_Address
        Private objsys As New DAL_WELNONO.clsWELNONO
        Private strreturn() As String
        Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Loads a pending entry for edit: for operation tag "U" it looks up the queued record by
        ''' the primary key on the screen, rebuilds its stored XML and returns it with status "-1".
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim Ds1 As New DataSet
            Dim DsSp As DataSet
            Dim Intcnt As Integer
            Dim StrUnAuthRet() As String
            Try
                'Assigning Event value to variables
                'start
                FnAssgnEvToStr(XMLStr, ColnEntVar, DsSp)
                'To Separate the Individual Entity values from the XML string
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DsSp, StrErrMsg, _ScrXmlSchema)
                'To Separate the Grid Dataset
                objXMLMsg.FuncGetXMLString(XMLStr, Ds1, DsSp, StrErrMsg)
                'Connection Created
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' The screen dataset is serialised and escaped angle brackets are turned back into
                ' literal ones, so "&lt;A&gt;" becomes "<A>" before the string is kept.
                strscreenxml = objTheDll.FnDSToXML(DsSp)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                'Concating the Values to check in unauthorization table
                strScrMVal = DsSp.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + DsSp.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                ' Only tag "U" is handled; any other tag reaches the close below and the function
                ' ends without a Return, so the caller receives Nothing.
                Select Case strOPRTN
                    Case "U"
                        ' FnGETUnAuth returns XML in element 1 whose first cell itself holds the
                        ' stored screen XML, which is why it is parsed twice into dsobj and then
                        ' dsun.
                        strPkid = DsSp.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        'Check Screen Value in Table.
                        StrUnAuthRet = objuna.FnGETUnAuth(strUnqID, strPkid)
                        'Setting the Details(To be Updation) ds
                        dsobj = objTheDll.FnXMLToDS(StrUnAuthRet(1), "")
                        'Setting the UnAuthorized Details(To be Updation) ds
                        dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")

                        'Updating the Details when Operation mode as Update
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                        'Setting the Updating Detials value in Xml format
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                        ' The connection is closed here because this Return skips the close after
                        ' End Select.
                        StrRet(0) = "-1"
                        objDATxn.FuncCloseConnection(strUnqID)
                        Return StrRet
                End Select
                objDATxn.FuncCloseConnection(strUnqID)
            Catch ex As Exception
                ' Closes the connection before rethrowing; the bare Throw keeps the original stack
                ' trace.
                objDATxn.FuncCloseConnection(strUnqID)
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Completes a queued entry: tag "A" runs FnApprove and tag "R" runs FnReject, each inside
        ''' a ReadCommitted transaction, and both then write header and detail through
        ''' FnInsertHdrDetl with the tag passed along.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Dim Ds1 As New DataSet
            Dim DsSp As DataSet
            Dim StrErr1 As String
            Dim Intcnt As Integer
            Dim ds As DataSet
            Dim strl As String
            Dim StrMsgCode As String
            Dim StrDelRet() As String
            Dim StrApprRet() As String
            Try
                'Assigning Event value to variables
                'start
                FnAssgnEvToStr(XMLStr, ColnEntVar, DsSp)
                'To Separate the Individual Entity values from the XML string
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DsSp, StrErrMsg, _ScrXmlSchema)
                'To Separate the Grid Dataset
                objXMLMsg.FuncGetXMLString(XMLStr, Ds1, DsSp, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strscreenxml = objTheDll.FnDSToXML(DsSp)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                'Concating the Values to check in unauthorization table
                strScrMVal = DsSp.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + DsSp.Tables("SAM_tPurpose").Rows(0)("DPurpose")
                ' The purpose, value date, row total and amount total are all read from the first
                ' row of SAM_tPurpose; a missing table, row or column throws and reaches the
                ' rollback in the Catch.
                Dim strScrMValPurpose As String
                Dim strScrMValDPurpose As String
                Dim strScrMValValuedt As String
                Dim strTotRows As String
                Dim strTotAmt As String
                Dim strTotBegBal As String

                strScrMValPurpose = DsSp.Tables("SAM_tPurpose").Rows(0)("Purpose")
                strScrMValValuedt = DsSp.Tables("SAM_tPurpose").Rows(0)("Valuedt")
                strTotRows = DsSp.Tables("SAM_tPurpose").Rows(0)("Totrows")
                strTotAmt = DsSp.Tables("SAM_tPurpose").Rows(0)("Totamt")

                strScrMValDPurpose = DsSp.Tables("SAM_tPurpose").Rows(0)("DPurpose")
                ' Any tag other than "A" or "R" skips both branches and only rebuilds the reply
                ' XML below.
                Select Case strOPRTN
                    Case "A"
                        'Begin Transaction
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        ' FnApprove reports its outcome in element 0; "1" lets the insert go
                        ' ahead, while "2" to "5" each map to a message code below.
                        StrApprRet = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                        ' On a successful insert the pending entry is deleted inside the same
                        ' transaction before commit, so removal and insert succeed or fail
                        ' together; a failed insert rolls both back.
                        If StrApprRet(0) = "1" Then
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strScrMValPurpose, strScrMValValuedt, strScrMValDPurpose, strTotRows, strTotAmt, strOPRTN)
                            If StrRet(0) = "-1" Then
                                StrDelRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If
                            ' Success path: appends P023 with fixed text and returns early with
                            ' the insert's status "-1", closing the connection itself because it
                            ' skips the close at the end.
                            If StrRet(0) = "-1" Then
                                strl = StrRet(1)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Approved", "")
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsSp, StrErrMsg)
                                objDATxn.FuncCloseConnection(strUnqID)
                                Return StrRet
                            Else
                                StrMsgCode = "V082"
                            End If
                        ElseIf StrApprRet(0) = "2" Then
                            StrMsgCode = "P003"
                        ElseIf StrApprRet(0) = "3" Then
                            StrMsgCode = "P009"
                        ElseIf StrApprRet(0) = "4" Then
                            StrMsgCode = "P010"
                        ElseIf StrApprRet(0) = "5" Then
                            StrMsgCode = "P007"
                        End If
                        ' For statuses "2" to "5" no insert was attempted, and whatever FnApprove
                        ' did in the transaction is committed.
                        If StrApprRet(0) <> "1" Then objDATxn.FuncCommitTransaction(strUnqID)
                        ' The message text comes from the resource file for the code and the
                        ' user's language, for example P003 when FnApprove returned "2".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "PROCESS", objTheDll.FNReadResource(StrMsgCode, strLang, "MSG"), "")

                    ' Reject path: FnReject runs first, and the header and detail insert is
                    ' attempted only if it returned "-1".
                    Case "R"
                        'Begin Transaction
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strScrMValPurpose, strScrMValValuedt, strScrMValDPurpose, strTotRows, strTotAmt, strOPRTN)
                        Else
                            ' On a failed reject its own result array stands in for the insert's,
                            ' so its status decides commit or rollback below.
                            StrRet = StrLclRet
                        End If
                        ' Commit with P004 only when both steps returned "-1"; otherwise
                        ' everything in the transaction is rolled back and V082 is appended.
                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                        End If
                End Select
                ' Element 0 keeps the status of the last assignment to StrRet, and element 1 is
                ' replaced with the screen XML plus the accumulated messages.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsSp, StrErrMsg)
                'End
                objDATxn.FuncCloseConnection(strUnqID)
                Return StrRet
            Catch ex As Exception
                ' A rollback is attempted before closing so that a failure inside either branch
                ' leaves no partial writes.
                objDATxn.FuncRollbackTransaction(strUnqID)
                objDATxn.FuncCloseConnection(strUnqID)
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Handles button events named by ctrlname: the view button checks the value date and
        ''' validates the uploaded rows, writing failing rows to filnm; the upload button queues the
        ''' screen XML for authorisation.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
            Dim ds1 As New DataSet
            Dim DsSp As DataSet
            Dim StrErr1 As String
            Dim ds As DataSet
            Dim str As String
            Dim strStatus As String
            Dim ln As String
            Dim tot As Integer
            Try
                FnAssgnEvToStr(xmlstr, ColnEntVar, DsSp)
                'To Separate the Individual Entity values from the XML string
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DsSp, StrErrMsg, _ScrXmlSchema)
                'To Separate the Grid Dataset
                objXMLMsg.FuncGetXMLString(xmlstr, ds1, DsSp, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' Unlike the other entry points, the escaped brackets are only replaced inside the
                ' view branch, so the upload branch queues this XML in its escaped form.
                strscreenxml = objTheDll.FnDSToXML(DsSp)
                Dim strDate As String
                ' Value date taken from the first SAM_tPurpose row and passed to the date check
                ' below.
                strDate = DsSp.Tables("SAM_tPurpose").Rows(0)("Valuedt")
                'Concating the Values to check in unauthorization table
                strScrMVal = DsSp.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + DsSp.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                Select Case ctrlname
                    Case "BTNBtnView"


                        strscreenxml = Replace(strscreenxml, "&gt;", ">")
                        strscreenxml = Replace(strscreenxml, "&lt;", "<")
                        ' FnBRS_schkValueDate returns "0" in element 0 when the date is not
                        ' accepted; the request then stops with a V002 message filled with the
                        ' field name "Value Date".
                        StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, strDate)
                        If StrLclRet(0) = "0" Then
                            str = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", str, "")
                            StrLclRet(0) = "0"
                            'setting the error message to dataset
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsSp, StrErrMsg)
                            objDATxn.FuncCloseConnection(strUnqID)
                            ' Early return with status "0" and the reply XML; the connection is
                            ' closed first because the later close is skipped.
                            Return (StrLclRet)
                        End If

                        ' A status of "-1" means every row passed and only the reply XML is built;
                        ' any other status means element 1 holds XML of the failing rows with
                        ' Acctid and RowNumber columns.
                        strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                        If strreturn(0) = "-1" Then
                            strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsSp, StrErrMsg)
                        Else
                            ' The report file is deleted and recreated empty so it holds only this
                            ' run's rows; the Using block disposes the handle at once so
                            ' AppendText can reopen the file below.
                            Dim fs As FileStream = Nothing
                            If File.Exists(filnm) Then
                                File.Delete(filnm)
                            End If
                            If Not File.Exists(filnm) Then
                                fs = File.Create(filnm)
                                Using fs
                                End Using
                            End If

                            ds = objTheDll.FnXMLToDS(strreturn(1), "")
                            ' tot stays 0 when no failing row is returned, so the loop writes
                            ' nothing and the message shows "0".
                            If ds.Tables(0).Rows.Count > 0 Then
                                tot = ds.Tables(0).Rows.Count
                            End If
                            ' The failing-row count is inserted into the V002 resource text, so
                            ' three failing rows produce a message carrying "3".
                            str = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(tot.ToString(), objTTDepr.FNReadResource("V002", strLang, "MSG"))

                            If File.Exists(filnm) Then
                                For i As Integer = 0 To tot - 1
                                    ' Each failing row becomes one line such as "Acctid:A1|Row
                                    ' Number:4", built from that row's two columns.
                                    ln = "Acctid:" & ds.Tables(0).Rows(i).Item("Acctid") & "|" & "Row Number:" & ds.Tables(0).Rows(i).Item("RowNumber")
                                    ' A new writer is opened and closed for every row, so each
                                    ' line is flushed to the file before the next one is written.
                                    Dim tw As StreamWriter = File.AppendText(filnm)
                                    tw.WriteLine(ln)
                                    tw.Close()
                                Next
                            End If

                            ' The count message is appended as a validation message while the
                            ' status in element 0 keeps the non "-1" value from FnValidationchk.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", str, "")
                            strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsSp, StrErrMsg)
                        End If

                    ' Upload path: the screen XML is queued with objuna under this menu, with
                    ' StrDispFld cleared so an empty display field is stored.
                    Case "BTNBtnUpload"

                        StrDispFld = ""
                        'Updating User unauthoriser Table.
                        If _ParentMnuId <> "" Then
                            ' With a parent menu set, an element 0 of "0" from FnFetchFrmUnAuth
                            ' leads to inserting the parent entry from _ParentXML first and then
                            ' this screen's entry only if the parent insert returned "-1"; any
                            ' other status queues just this screen's entry.
                            strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                            If strreturn(0) = "0" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                If strreturn(0) = "-1" Then
                                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                    If Not strreturn(0) = "-1" Then
                                        strStatus = "0"
                                    End If
                                Else
                                    strStatus = "0"
                                End If
                            Else
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                If Not strreturn(0) = "-1" Then
                                    strStatus = "0"
                                End If
                            End If
                        Else
                            ' Without a parent menu only this screen's entry is queued, and
                            ' element 0 of the insert result becomes the returned status.
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                strStatus = "0"
                            End If
                        End If

                        'Setting the Detals of Parent When Operation mode as Add.
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsSp, StrErrMsg)

                End Select
                objDATxn.FuncCloseConnection(strUnqID)
                ' For a ctrlname matching neither button, strreturn is not assigned here and keeps
                ' whatever the instance field held before.
                Return strreturn
            Catch ex As Exception
                objDATxn.FuncCloseConnection(strUnqID)
                Throw
            End Try
        End Function
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        End Function
        ''' <summary>
        ''' Prepares the first screen display: it parses the XML into a dataset named DETAIL without
        ''' opening a connection or calling FnAssgnEvToStr, and returns status "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsmain As New DataSet
                Dim dsgrid As New DataSet
                Dim dsupload As New DataSet
                Dim ret(2) As String
                dsmain.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsmain, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strxml, dsgrid, dsmain, StrErrMsg)
                ' Defaults the value date to the EVBUSNSDT entity value parsed just above into
                ' ColnEntVar.
                dsmain.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
                ret(0) = "-1"
                ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsmain, StrErrMsg)
                Return ret
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Reads the next sequence value for the purpose and branch without advancing it; when the
        ''' returned table has no row the function ends without a Return and yields Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim ds, ds1 As New DataSet
                Dim strRetValue As String
                With objSeqGen
                    ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    '' Check for the validity of the sequence
                    If ds.Tables(0).Rows.Count > 0 Then       '' Some sequence is there
                        strRetValue = ds.Tables(0).Rows(0)("Value")
                        Return strRetValue
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Copies the common event fields of the request into shared fields that every later step
        ''' uses, including the connection string from configuration.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                Dim ds1 As New DataSet
                Dim StrErr1 As String
                'Separate the Common Entity and Data Part
                objXMLMsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
                'Fetch the Common Values From Collection
                strScrID = ds1.Tables(0).Rows(0)("evScrId")
                strUsrID = ds1.Tables(0).Rows(0)("evUsrId")
                strLang = ds1.Tables(0).Rows(0)("evUsrBrwLang")
                strOPRTN = ds1.Tables(0).Rows(0)("evOprtnTag")
                strMnuID = ds1.Tables(0).Rows(0)("evMnuId")
                strbusnsdt = ds1.Tables(0).Rows(0)("evBusnsDt")
                strDtTime = ds1.Tables(0).Rows(0)("evDateTime")
                ' Builds the connection key from user, screen and timestamp and strips every
                ' space, so "U1", "S9" and "10 15" give "U1S91015".
                strUnqID = strUsrID & strScrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                StrOprBrId = ds1.Tables(0).Rows(0)("evBrId")
                strConn = objBConfg.GetCnStr
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column to SAM_tBrMst and sets it to the same value on each row; the row
        ''' count comes from Tables(0), and adding a column name that already exists throws.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                Dim intCnt As Integer
                DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
                For intCnt = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tBrMst").Rows(intCnt)(ItmName) = ItmVal.ToString()
                Next

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Reserves a sequence value: it reads the next value, then calls SetNextValue with it, and
        ''' if the reply's Changed column is not "0" it returns the value from that reply instead,
        ''' so a read value of 100 becomes 101 when the set reports a change to 101.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim ds, ds1 As New DataSet
                Dim strRetValue As String
                With objSeqGen
                    ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    '' Check for the validity of the sequence
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then       '' Some sequence is there
                            strRetValue = ds.Tables(0).Rows(0)("Value")
                            ds1 = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strRetValue, strPurpose, "", strBrID), "")
                            If ds1.Tables(0).Rows(0)("Changed") <> "0" Then
                                strRetValue = ds1.Tables(0).Rows(0)("Value")
                            End If
                            Return strRetValue
                        End If
                    End If

                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Returns list items as XML: the request is parsed into the shared ds field, and
        ''' objsys.FnRtnListItem is then called with two empty collections, so only the purpose and
        ''' strUnqID shape the result.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim Coln As New Collection
            Dim ColnStrxml As New Collection
            Dim StrRet1 As String
            Dim DStrRet1 As New DataSet
            Try
                'Separate the starting part and data part
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                ' Both listed purposes have empty branches, so every purpose reaches the same list
                ' call.
                Select Case strPurpose
                    Case "BSOPR"
                    Case "CY"
                End Select
                objsys.FuncInitComp()
                DStrRet1 = objsys.FnRtnListItem(strUnqID, strPurpose, ColnStrxml, Coln)
                StrRet1 = objTheDll.FnDSToXML(DStrRet1)
                StrRet1 = StrRet1
            Catch ex As Exception
                Throw
            Finally
                ' Runs whether or not an exception occurs; the XML string has already been taken
                ' from the dataset on success.
                DStrRet1 = Nothing
            End Try
            Return StrRet1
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
        ''' Set by the caller before an upload; a non-empty value makes the upload queue a parent
        ''' entry too.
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
        ''' XML stored as the parent entry's content when the upload queues it.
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
        ''' Schema passed to FuncGetXMLString when the entity values are separated from the request
        ''' XML.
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
        ''' <summary>
        ''' Returns element 0 of FnFilepathValidation as a record count; it opens the connection
        ''' with strUnqID and strConn left by an earlier call, so it needs one of the other entry
        ''' points to have run first on this instance.
        ''' </summary>
        Public Function FnValidationFilepath(ByVal filepath As String)
            Dim strRecCount As String
            Dim DsSet As DataSet
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            StrRet = objdal.FnFilepathValidation(strUnqID, filepath)
            strRecCount = StrRet(0)
            objDATxn.FuncCloseConnection(strUnqID)
            Return strRecCount
        End Function

    End Class
End Namespace
