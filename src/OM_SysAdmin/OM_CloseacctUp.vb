Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONO.DAL_SysAdmin.DAL_CloseacctUp
Imports WELNONO.BL_SysAdmin.BL_CloseacctUp
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports System.Data.SqlClient
Imports System.IO


Namespace OM_SysAdmin
''' <summary>
''' Handles one screen's request XML for pending account-closure uploads. Each public entry point
''' first reads the event header into fields, then loads the screen data into a DataSet and opens a
''' connection keyed by strUnqID. It then works through the pending-queue helper objuna and the data
''' layer objdal. Results come back as a string array: index 0 carries a status code and index 1 the
''' response XML.
''' </summary>
Public Class OM_CloseacctUp
#Region "members"


    ''' <summary>
    ''' StrRet is the array returned by FnFetchFrmDB and FnSetToDB. Index 0 holds a status code, and
    ''' "-1" is treated as success throughout. Index 1 holds the response XML built by
    ''' FuncSetXMLString.
    ''' </summary>
    Private StrRet(2), StrLclRet(2), strXML, strScrID, strUsrID, strOPRTN, strMnuID As String
    Dim StringXml, strScrMVal, strTblName, strConn, strUnqID, strPkid As String
    Dim StrMsgId, strDtTime, strscreenxml As String
    ''' <summary>
    ''' The same entity collection is passed to the schema pass of every request parse and to each
    ''' FuncSetXMLString call. FnInitPage also reads the business date from it under the key
    ''' EVBUSNSDT.
    ''' </summary>
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' Supplied through ScrXmlSchema before any public method runs. It is used only in the first,
    ''' schema-carrying FuncGetXMLString call of each method.
    ''' </summary>
    Private _ScrXmlSchema, _ScrXmlCaption As String
    'Error Handling
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    '//Declaration of Datasets & DataTables
    Dim dsobj As New DataSet
    Dim ds, dssel, dsun As New DataSet
    'transaction Flag
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    'String Array
    Dim str(2), StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per As String
    Dim strOptionType As String
    Dim StrCusId As String
    Dim strLang As String
    Dim strbusnsdt As String
    ''' <summary>
    ''' Set through the Base Property region. In FnCallFrmUIEvent's upload branch, a non-empty
    ''' parent menu id makes the parent screen's record get queued ahead of this screen's record.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String

    ''' <summary>
    ''' Branch id taken from evBrId. It is passed to every queue call, so approve, reject, delete
    ''' and insert all address the same queue entry.
    ''' </summary>
    Dim StrOprBrId As String
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet
    Dim StrCommitFld As String
    Dim dsRtn As New DataSet
    Dim dsDes As New DataSet
    Dim StrEdit, StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String
#End Region

#Region "Object Creation"
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_CloseacctUp
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Connection and transaction manager. Every call names its connection by strUnqID, and each
    ''' public path closes that connection before returning or rethrowing.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_SysAdmin.BL_CloseacctUp
    Dim objadd As New DAL_Address
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO

    Dim strreturn() As String

#End Region

    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Only the "U" operation tag produces a result. It looks up the pending queue entry by
    ''' HDU_PK_ID, restores the queued screen XML into a DataSet, and returns it with status "-1".
    ''' For any other tag, the connection is simply closed.
    ''' </summary>
    Public Function FnFetchFrmDB(XMLStr As String, Optional AllowOverride As Boolean = False) As String()
        Dim ds As DataSet
        Dim dsIn As New DataSet
        Dim strreturn As String()


        Try
            ''Step 1: Developing the XML
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)

            ''Step 2: Validating the XML -- happens within GetXMLString
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' The second parse, given dsIn, copies the request values into ds. The call above is
            ' the schema check.
            objXMLMsg.FuncGetXMLString(XMLStr, dsIn, ds, StrErrMsg)

            ' This must come after FnAssgnEvToStr, because strUnqID and strConn are only set
            ' there.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            strscreenxml = objTheDll.FnDSToXML(ds)
            ' Undoes entity escaping left by serialisation, so nested markup becomes real tags
            ' again. For example, "&lt;R&gt;" turns into "<R>".
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            ' Builds the queue key from the first SAM_tPurpose row. Purpose "P1" and DPurpose "F1"
            ' give "P1|F1". That row must exist, or the indexer throws.
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Select Case strOPRTN
                Case "U"
                    strPkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strreturn = objuna.FnGETUnAuth(strUnqID, strPkid)


                    ' The queue returns XML whose first cell holds the stored screen XML. That XML
                    ' is parsed a second time to get the screen data itself.
                    dsobj = objTheDll.FnXMLToDS(strreturn(1))
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))


                    ' Refreshes the record-status entries in ColnEntVar before the reply is built
                    ' from the queued data.
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)

                    StrRet(0) = "-1"

                    objDATxn.FuncCloseConnection(strUnqID)

                    Return StrRet


            End Select
            objDATxn.FuncCloseConnection(strUnqID)

        Catch ex As Exception
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Approves ("A") or rejects ("R") a pending upload. The queue change and the header/detail
    ''' insert share one ReadCommitted transaction, so both commit together or roll back together.
    ''' </summary>
    Public Function FnSetToDB(XMLStr As String, AllowOverride As String) As String()
        Dim ds As DataSet
        Dim dsIn As New DataSet
        Dim str() As String
        Dim [Error] As String
        Dim ro As String




        Try
            ''Step 1: Developing the XML
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)

            ''Step 2: Validating the XML -- happens within GetXMLString
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(XMLStr, dsIn, ds, StrErrMsg)

            objDATxn.FuncCreateConnection(strUnqID, strConn)


            strscreenxml = objTheDll.FnDSToXML(ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            ' Values from the first SAM_tPurpose row are passed straight to FnInsertHdrDetl.
            ' DPurpose is used as the file path argument.
            Dim Pur As String = ds.Tables("SAM_tPurpose").Rows(0)("Purpose")
            Dim value As String = ds.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            Dim totrows As String = ds.Tables("SAM_tPurpose").Rows(0)("Totrows")
            Dim filepath As String = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")


            Dim dupval As String

            Select Case strOPRTN

                Case "A"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ' Approval result "1" means go ahead. The codes 2 to 5 are mapped to message
                    ' keys further down.
                    str = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If str(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Pur, value, filepath, totrows, dupval, strOPRTN)

                        If StrRet(0) = "-1" Then
                            ' The queue entry is deleted inside the transaction and before the
                            ' commit. It therefore leaves the queue only when the insert reported
                            ' "-1".
                            Dim un = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        ' Success returns early with the P023 message. Failure sets V082 and falls
                        ' through to the shared message append below.
                        If StrRet(0) = "-1" Then
                            ro = StrRet(1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Apporved", "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            objDATxn.FuncCloseConnection(strUnqID)
                            Return StrRet
                        Else
                            [Error] = "V082"
                        End If

                    Else
                        ' When the approval result is anything but "1", the transaction is
                        ' committed rather than rolled back. The code is then mapped: 2 to P003, 3
                        ' to P009, 4 to P010, 5 to P007.
                        objDATxn.FuncCommitTransaction(strUnqID)
                        If str(0) = "2" Then
                            [Error] = "P003"
                        ElseIf str(0) = "3" Then
                            [Error] = "P009"
                        ElseIf str(0) = "4" Then
                            [Error] = "P010"
                        ElseIf str(0) = "5" Then
                            [Error] = "P007"
                        End If

                    End If

                    ' Looks up the message text for the chosen key in the user's language and
                    ' appends it to the error XML.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, [Error], "PROCESS", objTheDll.FNReadResource([Error], strLang, "MSG"), "")


                Case "R"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' Rejection removes the queue entry first. If that reports "-1", the
                    ' header/detail insert runs with operation tag "R". Otherwise the rejection's
                    ' own result becomes StrRet, which forces the rollback branch.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Pur, value, filepath, totrows, dupval, strOPRTN)
                    Else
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

            ' Shared exit for the paths that did not return early. Index 0 keeps the status from
            ' the last queue or data-layer call, and only index 1 is rebuilt.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            objDATxn.FuncCloseConnection(strUnqID)
            Return StrRet



        Catch ex As Exception
            ' On any exception, rollback is called before the connection is closed, and the
            ' exception is then rethrown.
            objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on ctrlname. BTNBtnView checks the value date and the uploaded rows, writing
    ''' failing rows to filnm. BTNBtnUpload places the screen data in the pending queue.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional AllowOverride As Boolean = False)
        Dim ds As DataSet
        Dim dsin As New DataSet, str As String, dsun As DataSet, rowcnt As Integer

        Dim Acctid_rownumber As String

        Dim vald As String

        Dim msg As String

        Dim i As Integer

        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            '2.Passing the XMLstring and DS to validate the schema againt xmlstring
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            '3.Passing the XMLstring and DS to populate the value from xml to DS 
            objXMLMsg.FuncGetXMLString(xmlstr, dsin, ds, StrErrMsg)

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            'retriving the screen level usractivity value dynamically from ds

            strscreenxml = objTheDll.FnDSToXML(ds)

            ' The value date is read before branching, since the view check tests it first.
            vald = ds.Tables("SAM_tPurpose").Rows(0)("Valuedt")

            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            '4.Based on Event action dispatching the control and redirecting to respective DAL for backend operation
            If ctrlname = "BTNBtnView" Then


                ' The entities are unescaped only in this branch. The upload branch queues
                ' strscreenxml still in its escaped form.
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, vald)
                ' A data-layer result of "0" means the value date failed the check. The method
                ' then returns at once with status "0" and message V002, parameterised with "Value
                ' Date".
                If StrLclRet(0) = "0" Then
                    msg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", msg, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objDATxn.FuncCloseConnection(strUnqID)
                    Return StrLclRet
                Else
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                    ' Validation result "-1" means no failing rows, so only the response XML is
                    ' rebuilt. Any other result carries XML listing the rows that failed.
                    If strreturn(0) = "-1" Then
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Else
                        Dim fs As FileStream = Nothing


                        ' The file is emptied by deleting it and then creating it fresh. The empty
                        ' Using block disposes the new stream at once, which frees the handle so
                        ' File.AppendText can reopen the file.
                        If File.Exists(filnm) Then
                            File.Delete(filnm)

                        End If


                        If Not File.Exists(filnm) Then
                            fs = File.Create(filnm)
                            Using (fs)
                            End Using

                        End If
                        dsun = objTheDll.FnXMLToDS(strreturn(1))

                        ' rowcnt stays 0 when there are no rows. In that case the loop below is
                        ' skipped and the message reports 0.
                        If (dsun.Tables(0).Rows.Count > 0) Then
                            rowcnt = dsun.Tables(0).Rows.Count
                        End If

                        msg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(rowcnt.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                        If File.Exists(filnm) Then
                            For i = 0 To rowcnt - 1

                                ' VB does not process escape sequences, so the two characters
                                ' backslash and n are appended as they are. Acctid "A1" with
                                ' RowNumber "3" adds "\nAcctid:A1|Row Number:3".
                                msg = msg + "\n" + "Acctid:" + dsun.Tables(0).Rows(i)("Acctid") + "|" + "Row Number:" + dsun.Tables(0).Rows(i)("RowNumber")

                                Acctid_rownumber = "Acctid:" + dsun.Tables(0).Rows(i)("Acctid") + "|" + "Row Number:" + dsun.Tables(0).Rows(i)("RowNumber")

                                ' Each row opens, writes and closes its own writer, so every line
                                ' reaches the file before the next row is handled.
                                Dim FileAppend As StreamWriter = File.AppendText(filnm)
                                FileAppend.WriteLine(Acctid_rownumber)


                                FileAppend.Close()
                            Next

                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", msg, "")

                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If
                End If
            End If
            'For Temp Handling 
            If ctrlname = "BTNBtnUpload" Then

                Dim StrRet As String
                ' Cleared so that every queue insert in this branch carries an empty display
                ' field.
                StrDispFld = ""


                If Not _ParentMnuId = "" Then


                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)

                    ' When the parent's entry is not already queued (result "0"), the parent's
                    ' record is inserted with _ParentXML first. This screen's record is inserted
                    ' only after that succeeds.
                    If strreturn(0) = "0" Then


                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)

                        If strreturn(0) = "-1" Then

                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then

                                StrRet = "0"

                            End If
                        Else
                            StrRet = "0"
                        End If


                    Else

                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then


                            StrRet = "0"

                        End If
                    End If
                Else


                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If Not strreturn(0) = "-1" Then


                        StrRet = "0"

                    End If
                End If

                ' The method returns the array from the last queue call, with its index 1 replaced
                ' by the response XML.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            End If

            objDATxn.FuncCloseConnection(strUnqID)
            Return strreturn

        Catch ex As Exception
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try


    End Function

    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional AllowOverride As Boolean = False)

    End Function

    ''' <summary>
    ''' Skips FnAssgnEvToStr and opens no connection. It validates and loads the request, then
    ''' pre-fills Valuedt with the business date and returns "-1" with the resulting XML.
    ''' </summary>
    Public Function FnInitPage(strxml As String, Optional AllowOverride As Boolean = False) As String()
        Try
            Dim dsIn As New DataSet
            Dim dsocntr As New DataSet
            Dim dstemp As New DataSet
            Dim strreturn(2) As String


            dsIn.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsIn, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsocntr, dsIn, StrErrMsg)

            ' The business date comes from the entity collection filled by the schema pass above,
            ' so this line must come after it.
            dsIn.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")


            strreturn(0) = "-1"
            strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsIn, StrErrMsg)

            Return strreturn

        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function


    ''' <summary>
    ''' Reads the next sequence value without moving the sequence on. When the result has no rows,
    ''' nothing is returned, and the caller gets Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim ds As New DataSet
            Dim dsResult As New DataSet
            Dim strTxnID As String
            Dim objClass As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = objSeqGen

            ds = objTheDll.FnXMLToDS(objClass.GetNextValue(strUnqID, strPurpose, strBrID))
            If ds.Tables(0).Rows.Count > 0 Then
                strTxnID = ds.Tables(0).Rows(0)("Value")
                Return (strTxnID)
            Else

            End If
            objClass = Nothing
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Must run before any other work in a request, because it sets the shared fields for the
    ''' operation tag, user, menu, language, branch, timestamp, unique key and connection string.
    ''' All of these are read from row 0 of the event table.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            Dim dsEvent As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, dsEvent, DS, StrErrMsg)

            strScrID = dsEvent.Tables(0).Rows(0)("evScrId")
            strUsrID = dsEvent.Tables(0).Rows(0)("evUsrId")
            strLang = dsEvent.Tables(0).Rows(0)("evUsrBrwLang")

            strOPRTN = dsEvent.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsEvent.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = dsEvent.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsEvent.Tables(0).Rows(0)("evDateTime")


            ' The connection key is user, screen and timestamp joined with spaces removed. User
            ' "U1", screen "S2" and time "T 3" give "U1S2T3".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsEvent.Tables(0).Rows(0)("evBrId")
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Adds a string column to SAM_tBrMst and fills every row with the same value. The loop counts
    ''' rows in Tables(0), so that count must match SAM_tBrMst's. Adding a column name that already
    ''' exists throws DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim i As Integer
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, System.Type.GetType("System.String"))

            For i = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function


    ''' <summary>
    ''' Fetches the next sequence value and then commits it with SetNextValue. If the result's
    ''' Changed is not "0", the value returned by the set call replaces the fetched one. It returns
    ''' Nothing when no table or no row comes back.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim dsTemp As New DataSet
            Dim dsResult As New DataSet
            Dim strTxnID As String
            Dim objClass As WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator = objSeqGen

            dsTemp = objTheDll.FnXMLToDS(objClass.GetNextValue(strUnqID, strPurpose, strBrID))
            If dsTemp.Tables.Count > 0 Then
                If dsTemp.Tables(0).Rows.Count > 0 Then
                    strTxnID = dsTemp.Tables(0).Rows(0)("Value")

                    dsResult = objTheDll.FnXMLToDS(objClass.SetNextValue(strUnqID, strTxnID, strPurpose, "", strBrID))
                    If dsResult.Tables(0).Rows(0)("Changed") <> "0" Then
                        strTxnID = dsResult.Tables(0).Rows(0)("Value")
                    Else

                    End If

                    Return (strTxnID)

                End If
            Else

            End If
            objClass = Nothing
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function


    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim Coln1, Coln2 As New Collection
        Dim ListItem As New DataSet
        Dim strData As String
        Try

            ' Loads the request into the class-level ds field, not into a local DataSet as the
            ' other methods do.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            '2.Passing the XMLstring and DS to validate the schema againt xmlstring
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select
            objsys.FuncInitComp()
            ' The list is fetched with two empty collections, so only strPurpose and the
            ' connection key shape the query.
            ListItem = objsys.FnRtnListItem(strUnqID, strPurpose, Coln1, Coln2)
            strData = objTheDll.FnDSToXML(ListItem)

            Return strData

        Catch ex As Exception
            Throw
        Finally
            ListItem = Nothing
        End Try

    End Function


#Region "Base Property"

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' When this is non-empty, an upload queues the parent screen's entry under this menu id before
    ''' the current screen's entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' The XML stored with the parent's queue entry during an upload.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before any request method runs, because every schema validation pass reads it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region


End Class
End Namespace
