Imports System.Xml
Imports TTDataAccess
Imports WELNONO.BL_SysAdmin
Imports System.IO
Imports System.Data
Imports WELNONO.DAL_SysAdmin
Namespace OM_SysAdmin
''' <summary>
''' Drives one upload screen whose request XML carries event fields and a SAM_tPurpose row. Every
''' public entry point except FnInitPage first calls FnAssgnEvToStr, then opens a connection keyed
''' by strUnqID, works through it and closes it again, including when an exception is rethrown. The
''' Upload button parks the screen XML in the unauthorised store. Approve ("A") and reject ("R") in
''' FnSetToDB later pass the same purpose fields to objdal.FnInsertHdrDetl. Results are string
''' arrays whose element 0 is a status, where "-1" is treated as success, and whose element 1 is the
''' response XML.
''' </summary>
Public Class OM_BRSUpload
    ''' <summary>
    ''' Declaring with (2) gives three slots, 0 to 2. StrRet is a field, and FnSetToDB replaces it
    ''' with whatever array the data layer or FnReject returns.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2), strXML As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' strOPRTN comes from evOprtnTag and picks the branch taken in FnFetchFrmDB and FnSetToDB.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, StringXml As String
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' strScrMVal is the key for the unauthorised store, built as Purpose + "|" + DPurpose. For
    ''' example, Purpose "BRS01" and DPurpose "in.csv" give "BRS01|in.csv". A stored record is found
    ''' again only if both fields come back unchanged.
    ''' </summary>
    Dim strScrMVal, strTblName, strConn, strUnqID, strPkid, StrMsgId, strDtTime, strscreenxml As String
    ''' <summary>
    ''' Filled by the schema-driven parse of the request XML and passed back to FuncSetXMLString
    ''' when each response is built.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' This is a field, and FuncAppendMessage returns the extended string. Messages appended during
    ''' one call therefore stay in it for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_BRSUpload
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' dsobj and dsun unpack the stored record in FnFetchFrmDB. The field ds is used only by
    ''' FnRtnListItem, because the other methods declare a local ds that hides it.
    ''' </summary>
    Dim dsobj, ds, dssel, dsun As New DataSet
    ''' <summary>
    ''' Connections and transactions in objDATxn are addressed by strUnqID, so FnAssgnEvToStr must
    ''' run before any call on it.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim str(2) As String
    Dim StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per, strOptionType, StrCusId, strLang, strbusnsdt As String

    Dim objbl As New WELNONO.BL_SysAdmin.BL_BRSUpload
    Private objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' When _ParentMnuId is non-empty, Upload also stores _ParentXML under the parent menu before
    ''' storing this screen's own record.
    ''' </summary>
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim StrOprBrId As String
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    ''' <summary>
    ''' Result of FnCallFrmUIEvent. If ctrlname matches neither button, the method returns whatever
    ''' this field held from an earlier call on this instance.
    ''' </summary>
    Dim strreturn() As String
    Dim dsDesc As New DataSet
    Dim StrCommitFld As String
    Dim dsRtn, dsDes As New DataSet
    Dim StrEdit As String
    Dim StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Handles only the "U" tag. It reloads the pending unauthorised record for the key and returns
    ''' it as screen XML with status "-1". For any other tag the function reaches its end without a
    ''' Return, so the caller receives Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        '^*************************************************************************************************
        ' Procedure Name   : FnFetchFrmDB
        ' Purpose          : Fetches data to initialise the UI
        ' Parameters       : XMLStr - Form fields in XML
        '                    AllowOverride - 
        ' Return           : The results as string
        ' Scope            : Public
        '***************************************************************************************************
        Dim dsCombinedSpl As New DataSet
        Dim ds As DataSet
        Dim i As Integer
        Dim strUnAuthRet() As String

        Try
            ' Fills the event fields, strUnqID and strConn. The connection opened a few lines
            ' below depends on both.
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            ' The same request XML is parsed twice: first with the screen schema to build
            ' ColnEntVar, then without the schema to fill the data sets.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsCombinedSpl, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            ' Only the &gt; and &lt; entities are turned back into angle brackets, so nested XML
            ' reads as markup. Other entities such as &amp; stay escaped.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Uses the same Purpose|DPurpose key that FnSetToDB and FnCallFrmUIEvent build.
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN
                Case "U"
                    ' The control table's HDU_PK_ID selects which unauthorised record to read.
                    strPkid = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strUnAuthRet = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' The record is unwrapped twice. Element 1 of the result is XML, and the first
                    ' cell of its first row holds the saved screen XML, which is parsed again into
                    ' dsun.
                    dsobj = objTheDll.FnXMLToDS(strUnAuthRet(1))
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    ' "-1" marks success, which is the same convention FnSetToDB tests for.
                    StrRet(0) = "-1"
                    objDATxn.FuncCloseConnection(strUnqID)
                    Return StrRet

            End Select
            ' The connection is closed on both the normal path and the exception path. Throw
            ' rethrows the original exception with its stack intact.
            objDATxn.FuncCloseConnection(strUnqID)
        Catch ex As Exception
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves ("A") or rejects ("R") the pending upload inside one transaction. In both cases the
    ''' purpose fields are passed to objdal.FnInsertHdrDetl along with strOPRTN, so the data layer
    ''' can tell the two cases apart. Any other tag skips both branches, and the method returns the
    ''' StrRet field with only element 1 rebuilt.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        '^************************************************************************************************************************************************************
        ' Procedure Name   : FnSetToDB
        ' Purpose          : Update the data in DB
        ' Parameters       : XMLStr - Form field values in XML
        '                    AllowOverride - 
        ' Return           : The results as string
        ' Scope            : Public
        ' Calls            : FnInsertHdrDetl
        '******************************************************************************************************************************************************************
        Dim dsCombinedSpl As New DataSet
        Dim ds, dsret As DataSet
        Dim StrMsgId As String
        Dim strUnAuthRet() As String
        Dim strRetMsg As String
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsCombinedSpl, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            ' Each value is read from the first SAM_tPurpose row and converted implicitly to
            ' String, so the row and these columns must exist and be non-null. DPurpose doubles as
            ' the file path sent to the data layer.
            Dim Purpose As String = ds.Tables("SAM_tPurpose").Rows(0).Item("Purpose")
            Dim Valuedt As String = ds.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
            Dim Totrows As String = ds.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
            Dim Totamt As String = ds.Tables("SAM_tPurpose").Rows(0).Item("Totamt")
            Dim FilePath As String = ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN
                Case "A"
                    Dim str() As String
                    ' The transaction starts before FnApprove, so the approval, the insert and the
                    ' removal of the unauthorised record commit or roll back together.
                    objDATxn.FuncBeginTransaction(strUnqID)
                    str = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    ' Only code "1" goes on to write data. Codes "2" to "5" only choose a message
                    ' id below.
                    If str(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, Valuedt, FilePath, Totrows, Totamt, strOPRTN)
                        If StrRet(0) = "-1" Then
                            ' The pending record is removed only after the insert succeeds. If
                            ' that removal fails, everything is rolled back and element 0 becomes
                            ' "0", which sends control into the V082 branch below.
                            strUnAuthRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            If strUnAuthRet(0) = "-1" Then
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
                        ' On success, element 1 from the data layer becomes the parameter of
                        ' message P023. The method then returns early and skips the shared tail at
                        ' the end.
                        If StrRet(0) = "-1" Then
                            strRetMsg = StrRet(1)
                            Dim strMsg As String
                            strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strRetMsg, objTheDll.FNReadResource("P023", strLang))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsg)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg) ' Return the Error Messages
                            objDATxn.FuncCloseConnection(strUnqID)
                            Return StrRet
                        Else
                            ' On failure the data-layer array is still returned. Its element 1 is
                            ' overwritten by the response XML in the shared tail.
                            StrMsgId = "V082"
                        End If

                    ElseIf str(0) = "2" Then
                        StrMsgId = "P003" 'No Unauthorised record 
                    ElseIf str(0) = "3" Then
                        StrMsgId = "P009" 'Cannot authorise yourself
                    ElseIf str(0) = "4" Then
                        StrMsgId = "P010" 'have been already authorised
                    ElseIf str(0) = "5" Then
                        StrMsgId = "P007" 'REC_STATUS_A
                    End If
                    ' For any code other than "1", only FnApprove has run inside the transaction,
                    ' and this commit ends it. The "1" path has already committed or rolled back
                    ' above.
                    If str(0) <> "1" Then objDATxn.FuncCommitTransaction(strUnqID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objTheDll.FNReadResource(StrMsgId, strLang))
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    ' FnReject runs first. The header/detail insert is attempted only when the
                    ' reject returns "-1".
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, Valuedt, FilePath, Totrows, Totamt, strOPRTN)
                    Else
                        ' A failed reject passes its own status through, so the check below rolls
                        ' back and reports V082.
                        StrRet = StrLclRet
                    End If

                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang))
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang))
                    End If
            End Select
            ' Shared tail for reject, for a failed approve and for the non-"1" approve codes. It
            ' turns the accumulated messages into the response XML.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg) ' Return the Error Messages
            objDATxn.FuncCloseConnection(strUnqID)
            Return StrRet
        Catch Ex As Exception
            ' Rollback is attempted whether or not a transaction had begun before the exception.
            objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' View checks the value date, then runs the data-layer validation. Any rows it reports are
    ''' written to the file filnm, one line each, and listed in a V002 message. Upload stores the
    ''' screen XML in the unauthorised store, optionally under a parent menu as well. The method
    ''' returns strreturn, whose element 1 is rebuilt as the response XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        '^*****************************************************************************************************
        ' Procedure Name   : FnCallFrmUIEvent
        ' Purpose          : Procedure for the View and Upload buttons
        ' Parameters       : 
        ' Return           : The results as string
        ' Scope            : Public
        '******************************************************************************************************
        Dim iCnt As Integer
        Dim dsData As New DataSet
        Dim dsresult As DataSet
        Dim ErrorMsgId As String
        Dim StrMsgId As String
        Dim i As Integer
        Dim ds As DataSet
        Dim strMsg As String
        Dim ValueDate As String
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dsData, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)

            ValueDate = ds.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Dim Line As String
            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' A status of "0" rejects the value date. The method then returns at once with
                ' message V002, using "Value Date" as its parameter.
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, ValueDate)
                If StrLclRet(0) = "0" Then
                    strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strMsg)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg ' Return the Error Messages
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objDATxn.FuncCloseConnection(strUnqID)
                    Return StrLclRet
                End If


                ' Gets the unescaped screen XML. A status of "-1" means there is nothing to
                ' report. Any other status is expected to carry, in element 1, rows with
                ' REF_CHQ_NO and RowNumber columns.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Else

                    Dim fs As FileStream = Nothing

                    ' Any existing file is deleted and recreated empty, so each View writes a
                    ' fresh report. The empty Using block disposes the handle at once, which lets
                    ' AppendText reopen the file below.
                    If File.Exists(filnm) Then
                        File.Delete(filnm)
                    End If

                    If Not File.Exists(filnm) Then
                        fs = File.Create(filnm)
                        Using fs
                        End Using
                    End If

                    dsresult = objTheDll.FnXMLToDS(strreturn(1))
                    ' If there are no rows, iCnt stays 0. The loop is then skipped and the message
                    ' parameter is "0".
                    If dsresult.Tables(0).Rows.Count > 0 Then
                        iCnt = dsresult.Tables(0).Rows.Count
                    End If
                    ' The row count is substituted into the V002 text as its parameter.
                    strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(iCnt.ToString, objTTDepr.FNReadResource("V002", strLang))

                    If File.Exists(filnm) Then

                        For i = 0 To iCnt - 1

                            ' For REF_CHQ_NO "100234" and RowNumber "7", this appends "Cheque
                            ' No:100234|Row Number:7". VB string literals have no escapes, so "\n"
                            ' adds a backslash and the letter n, not a line break.
                            strMsg = strMsg + "\n" + "Cheque No:" + dsresult.Tables(0).Rows(i).Item("REF_CHQ_NO") + "|" + "Row Number:" + dsresult.Tables(0).Rows(i).Item("RowNumber")
                            Line = "Cheque No:" + dsresult.Tables(0).Rows(i).Item("REF_CHQ_NO") + "|" + "Row Number:" + dsresult.Tables(0).Rows(i).Item("RowNumber")

                            ' The file is opened in append mode and closed again for every row.
                            Dim avar As StreamWriter = File.AppendText(filnm)
                            avar.WriteLine(Line)
                            avar.Close()

                        Next

                    End If

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsg)
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                End If

            End If


            ' A separate If from the View branch, but a control name can match only one of them.
            If ctrlname = "BTNBtnUpload" Then

                StrDispFld = ""
                ' With a parent menu, the code first looks for the parent's pending record under
                ' the same key. If the lookup returns "0", the parent XML is inserted before this
                ' screen's record. Otherwise only this screen's record is inserted.
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                ErrorMsgId = "0"
                            End If
                        Else
                            ErrorMsgId = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            ErrorMsgId = "0"
                        End If

                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If Not strreturn(0) = "-1" Then
                        ErrorMsgId = "0"
                    End If
                End If
                ' Element 0 keeps the status of the last insert, while element 1 becomes the
                ' response XML.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If

            objDATxn.FuncCloseConnection(strUnqID)
            Return strreturn


        Catch ex As Exception
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
            Exit Function
        End Try

    End Function


    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        '**********************************************************************************************
        'Procedure Name    : FnDeleteFrmDB
        'Parameters        : strXML
        'Return            : Results as string
        '***********************************************************************************************
    End Function

    ''' <summary>
    ''' Builds the first page without opening a connection and without calling FnAssgnEvToStr. It
    ''' defaults the value date to the business date and returns status "-1" with the screen XML.
    ''' The local StrRet hides the field of the same name.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        '^**************************************************************************************************
        ' Procedure Name   : FnInitPage
        ' Purpose          : This Procedure is called when initializing the page for the first time
        ' Parameters       : strXML - contains the XML which has all the information abt screen ids, parent ids,oprtn
        '                    tag info etc.. in XML format
        '                    AllowOverride - Default is False.
        ' Return           : The values to be filled in front end 
        ' Scope            : Public
        ' Calls            : FuncGetXMLString,FuncSetXMLString,FnRtnEntColValue
        ' Assumptions      : The XMl passed is assumed to be correct with the mandatory tags which are passed from the basecontrol
        '***************************************************************************************************
        Try
            Dim dsCombinedSpl As New DataSet
            Dim ds As New DataSet
            Dim dsLW As New DataSet
            Dim StrRet(2) As String

            ' The name is set before the XML is parsed into the data set.
            dsCombinedSpl.DataSetName = "DETAIL"
            'Extract the XML Based on the ColListing Variable object
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsCombinedSpl, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, ds, dsCombinedSpl, StrErrMsg)
            ' Takes the EVBUSNSDT value from the entity collection built by the schema parse just
            ' above.
            dsCombinedSpl.Tables("SAM_tPurpose").Rows(0).Item("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCombinedSpl, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value without advancing it. If the sequence result has no rows, no
    ''' Return is reached and the caller receives Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        '^*********************************************************************************************
        ' Procedure Name   : FnGetAutoNum
        ' Purpose          : Gets auto numbering fields
        ' Parameters       : strUnqID - Unique User Trans id
        '                    strPurpose - SAM Standard Log Purpose
        '                    strBrID - Branch ID
        ' Return           : Current Number String
        ' Scope            : Private
        ' Date             : 27-Aug-2007
        '***********************************************************************************************
        Try
            Dim dsTI, dsRes As New DataSet
            Dim StrRet As String

            With objSeqGen
                dsTI = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsTI.Tables(0).Rows.Count > 0 Then
                    StrRet = dsTI.Tables(0).Rows(0).Item("Value")
                    Return StrRet
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Copies the event fields from the first parsed row into class fields and builds strUnqID. For
    ''' example, user "U1", screen "S9" and time "10 15" give "U1S91015" once spaces are removed. It
    ''' also loads the connection string from configuration.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsEv As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsEv, DS, StrErrMsg)
            strScrID = dsEv.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEv.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsEv.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsEv.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEv.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsEv.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsEv.Tables(0).Rows(0).Item("evDateTime")
            ' This id names the connection and transaction in objDATxn, so it must be identical
            ' for every call made during one request.
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsEv.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Adds a string column to SAM_tBrMst and sets it to the same value on each row. If a column of
    ''' that name already exists, DataColumnCollection.Add throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        '^******************************************************************************************************************************
        ' Procedure Name   : FnAssignToDS
        ' Purpose          : Assigns a dataset item 
        ' Parameters       : DSet - DataSet in which a new col is to be added
        '                    ItmName - Name for the Column
        '                    ItmVal - Value to be set in the respective column
        ' Return           : Nothing
        ' Scope            : Private
        ' Assumptions      : Records are available in the DataSet
        ' Date             : 30-Sep-2007
        '*******************************************************************************************************************************
        'Declarations
        Dim LcnCntr As Integer

        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            ' The loop count comes from Tables(0), while the values are written into SAM_tBrMst.
            For LcnCntr = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(LcnCntr).Item(ItmName) = ItmVal.ToString
            Next LcnCntr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value, then writes it back through SetNextValue. If the reply's
    ''' "Changed" flag is not "0", the value returned by that reply is used instead. Without tables
    ''' or rows, the caller receives Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        '^*******************************************************************************************
        ' Procedure Name   : FnSetAutoNum
        ' Purpose          : Set auto numbering fields
        ' Parameters       : strUnqID - Unique User Trans id
        '                    strPurpose - SAM Standard Log Purpose
        '                    strBrID - Branch ID
        ' Return           : Current number String
        ' Scope            : Private
        ' Date             : 27-Aug-2007
        '********************************************************************************************
        Try
            Dim dsTI, dsRes As New DataSet
            Dim StrRet As String
            Dim strFin As String
            With objSeqGen
                dsTI = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsTI.Tables.Count > 0 Then
                    If dsTI.Tables(0).Rows.Count > 0 Then
                        StrRet = dsTI.Tables(0).Rows(0).Item("Value")
                        dsRes = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, StrRet, strPurpose, "", strBrID))
                        If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            StrRet = dsRes.Tables(0).Rows(0).Item("Value")
                        End If
                        Return StrRet
                    End If

                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Parses the request for its event fields, then asks objsys for the list named by strPurpose,
    ''' passing two empty collections. The resulting data set is returned as XML. This path uses the
    ''' ds field rather than a local variable.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        '^*****************************************************************************************************************
        ' Procedure Name   : FnRtnListItem
        ' Purpose          : This Procedure is called when Function/Procedure whose purpose is given
        ' Parameters       : strPurpose - Defines which Function/Procedure is to be called
        '                    strxml - Screen XML
        ' Return           : String of Item records that is to be filled as list
        ' Scope            : Public
        '*******************************************************************************************************************

        Dim colStr1 As New Collection
        Dim colStr2 As New Collection
        Dim dsRtn As New DataSet
        Dim strRet As String
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select
            ' FuncInitComp is called before the list query on the same object.
            objsys.FuncInitComp()
            dsRtn = objsys.FnRtnListItem(strUnqID, strPurpose, colStr1, colStr2)
            strRet = objTheDll.FnDSToXML(dsRtn)
            Return strRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs after the XML string has been built, so the value returned is unaffected.
            dsRtn = Nothing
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

    ''' <summary>
    ''' A non-empty value switches Upload to the parent-plus-child insert path.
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
    ''' Stored as the parent's pending record when Upload inserts under ParentMnuId.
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
    ''' Passed as the schema to the first parse in every entry point, and it determines what
    ''' ColnEntVar holds.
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
