Namespace OM_SysAdmin
#Region "Class"
    Public Class OM_CoroacctUp

#Region "Fields"

        ''' <summary>
        ''' Shared return array reused by the methods below; slot 0 carries the status ("-1" on
        ''' success) and slot 1 the response XML. Because it is a field, it keeps its last contents
        ''' between calls on the same instance.
        ''' </summary>
        Private StrRet(2) As String
        Private StrLclRet(2) As String

        ''' <summary>
        ''' Slot 1 of StrLclRet carries the XML when slot 0 holds a status from a reject or
        ''' value-date check.
        ''' </summary>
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
        ''' Built by FnAssgnEvToStr from user, screen and request time; every connection,
        ''' transaction and data call in this class is keyed by it.
        ''' </summary>
        Private strUnqID As String
        Private strPkid As String

        Private StrMsgId As String
        Private strDtTime As String
        Private strscreenxml As String
        ''' <summary>
        ''' Entity-value collections filled by FuncGetXMLString from the request and handed back
        ''' into FuncSetXMLString when the response is built.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' Message accumulator that FuncAppendMessage appends to. It is a field initialised once,
        ''' so messages from an earlier call on the same instance are still present in later
        ''' responses.
        ''' </summary>
        Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Private dsobj As New DataSet
        Private ds As New DataSet
        Private dssel As New DataSet
        Private dsun As New DataSet


        Private TxnFlag As Boolean
        Private StrBrid As String
        Dim str(2) As String
        Dim StrEffDt As String
        Private StrMinsalary As String
        Private StrNo_Times As String
        Private StrTax_Per As String
        Private strOptionType As String
        Private StrCusId As String
        Private strLang As String
        Private strbusnsdt As String
        ''' <summary>
        ''' Parent menu, screen and XML, set through the properties below; the upload branch of
        ''' FnCallFrmUIEvent uses the menu and XML to queue a pending parent record first.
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

        Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objdal As New DAL_SysAdmin.DAL_CoroacctUp
        Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objbl As New BL_SysAdmin.BL_CoroacctUp
        Private objadd As New DAL_Address
        Private objsys As New DAL_WELNONO.clsWELNONO

        ''' <summary>
        ''' Result array of validation and unauthorized-queue calls in FnCallFrmUIEvent; being a
        ''' field, it keeps its value when no branch there assigns it.
        ''' </summary>
        Private strreturn() As String
        Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#End Region

#Region "Save/Update/Delete Record"
        ''' <summary>
        ''' Loads the pending (unauthorized) copy of a record for the "U" operation tag and returns
        ''' it as screen XML with StrRet(0) = "-1". For any other tag no branch assigns the result,
        ''' so the function returns Nothing.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim ds As DataSet = Nothing
            Dim dsXtra As New DataSet


            Try
                ' Reads the event header first, because strUnqID, strConn and strOPRTN set there
                ' are needed by every later step.
                FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, dsXtra, ds, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strscreenxml = objTheDll.FnDSToXML(ds)
                ' Escaped angle brackets in the serialized DataSet are turned back into literal
                ' ones before the XML is kept in strscreenxml.
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' Pending-record key is Purpose and DPurpose joined by a bar, e.g. Purpose "P1"
                ' and DPurpose "7" give "P1|7"; the unauthorized-queue calls use this key.
                strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                Select Case strOPRTN
                    Case "U"
                        ' The pending record is located through the primary key carried in the
                        ' TBLCONTROLDEF table of the request.
                        strPkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        Dim Str2() As String

                        Str2 = objuna.FnGETUnAuth(strUnqID, strPkid)
                        ' Str2(1) is XML whose first table's first cell is itself XML; it is
                        ' parsed twice to reach the stored screen data in dsun.
                        dsobj = objTheDll.FnXMLToDS(Str2(1), "")
                        dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")

                        ' The response is built from dsun, not from the request DataSet, so the
                        ' screen receives the stored pending values.
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                        StrRet(0) = "-1"
                        FnFetchFrmDB = StrRet

                End Select

            Catch Ex As Exception
                Throw
            Finally
                ' The connection opened above is closed whether the call succeeds or throws.
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Approves ("A") or rejects ("R") a pending record inside a serializable transaction. It
        ''' writes the header and detail rows through FnInsertHdrDetl and returns StrRet with the
        ''' response XML and appended messages in slot 1.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

            Dim ds As DataSet = Nothing
            Dim dsXtra As New DataSet
            Dim Str1() As String
            Dim Str2() As String
            Dim strNarr As String
            Dim strErrCode As String = Nothing

            Try
                FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, dsXtra, ds, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strscreenxml = objTheDll.FnDSToXML(ds)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                ' Purpose, Valuedt, Totrows and DPurpose from the first SAM_tPurpose row become
                ' the arguments of FnInsertHdrDetl; the method needs at least one row in that
                ' table.
                Dim Purpose As String = ds.Tables("SAM_tPurpose").Rows(0)("Purpose")

                Dim date1 As String = ds.Tables("SAM_tPurpose").Rows(0)("Valuedt")
                Dim totaldays As String = ds.Tables("SAM_tPurpose").Rows(0)("Totrows")
                Dim Id As String = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                ' Always passed as Nothing to FnInsertHdrDetl from this method.
                Dim strFilPath As String = Nothing


                Select Case strOPRTN
                    Case "A"

                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.udtSerializable)
                        ' FnApprove runs inside the transaction, so its effects are committed or
                        ' rolled back together with the insert below.
                        Str2 = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)

                        If Str2(0) = "1" Then

                            ' The insert only runs when approval returned "1". A "-1" result
                            ' removes the pending row and commits; any other result rolls back
                            ' both the approval and the insert.
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, date1, Id, totaldays, strFilPath, strOPRTN)
                            If StrRet(0) = "-1" Then
                                ' Delete from Unauth Table.
                                Str1 = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If
                            ' On success the method appends message P023 and returns at once,
                            ' skipping the common message step after the Select.
                            If StrRet(0) = "-1" Then
                                Dim StrBrCode As String
                                StrBrCode = StrRet(1)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Apporved", "")
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                FnSetToDB = StrRet
                                Exit Function
                            End If
                            ' Reached only when the insert failed after approval; V082 is then
                            ' appended below.
                            strErrCode = "V082"
                        Else
                            ' When approval does not return "1" the transaction is committed
                            ' rather than rolled back. Result codes map to messages as 2→P003,
                            ' 3→P009, 4→P010 and 5→P007; any other value leaves strErrCode as
                            ' Nothing.
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            ' StrRet is not reassigned on this path, so its slot 0 is whatever it
                            ' held before this call.
                            If Str2(0) = "2" Then
                                strErrCode = "P003"
                            Else
                                If Str2(0) = "3" Then
                                    strErrCode = "P009"
                                Else
                                    If Str2(0) = "4" Then
                                        strErrCode = "P010"
                                    Else
                                        If Str2(0) = "5" Then
                                            strErrCode = "P007"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' The message text is read from the resource store by code and browser
                        ' language, so each code above needs a matching "MSG" resource.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTheDll.FNReadResource(strErrCode, strLang, "MSG"), "")

                    Case "R"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.udtSerializable)
                        ' The row is removed from the pending queue first. The reject operation
                        ' tag is then passed to FnInsertHdrDetl only if that removal returned
                        ' "-1".
                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                        If StrLclRet(0) = "-1" Then
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, date1, Id, totaldays, strFilPath, strOPRTN)
                        Else
                            ' A failed reject result is passed straight through as the method's
                            ' result, and the transaction is rolled back below.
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
                ' The common exit for both operation tags overwrites slot 1 with the response XML,
                ' which carries all appended messages.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                FnSetToDB = StrRet

            Catch Ex As Exception
                ' Any exception undoes the open transaction before it propagates; the Finally
                ' block still closes the connection.
                objDATxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        ''' <summary>
        ''' Handles screen button events. BTNBtnView validates the value date and the uploaded rows
        ''' and writes failing rows to the file named by filnm. BTNBtnUpload queues the screen
        ''' record, and when a parent menu is set also a parent record, for authorization. It
        ''' returns a status/XML array.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)

            Dim ds As DataSet = Nothing
            Dim dsXtra As New DataSet
            Dim strNarr As String
            Dim valdate As String
            Dim tmparray() As String
            Dim colcount As Integer
            Dim rowcnt As Integer
            Dim dtbl As DataSet
            Dim strline As String
            Dim msg As String
            Dim valcnt As String
            Dim filestream As System.IO.FileStream
            Dim filewrt As System.IO.StreamWriter
            Try
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(xmlstr, dsXtra, ds, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strscreenxml = objTheDll.FnDSToXML(ds)
                ' Valuedt from the first SAM_tPurpose row is what the value-date check receives.
                valdate = ds.Tables("SAM_tPurpose").Rows(0)("Valuedt")

                strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
                Select Case ctrlname
                    Case "BTNBtnView"
                        strscreenxml = Replace(strscreenxml, "&gt;", ">")
                        strscreenxml = Replace(strscreenxml, "&lt;", "<")

                        ' A "0" from the value-date check rejects the request with V002, with
                        ' "Value Date" filled into the message text, and returns early without
                        ' running row validation.
                        StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, valdate)
                        If StrLclRet(0) = "0" Then
                            msg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", msg, "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            FnCallFrmUIEvent = StrLclRet
                            Exit Function
                        Else
                            ' FnValidationchk receives the unescaped screen XML; a "-1" result
                            ' means no failing rows, so only the response XML is rebuilt.
                            strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                            If strreturn(0) = "-1" Then


                                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)


                            Else

                                filestream = Nothing
                                ' Any previous file is removed and a new one is created. The Using
                                ' block disposes the stream at once, leaving an empty file that
                                ' the loop below appends to.
                                If System.IO.File.Exists(filnm) Then
                                    System.IO.File.Delete(filnm)
                                End If

                                If (Not System.IO.File.Exists(filnm)) Then
                                    filestream = System.IO.File.Create(filnm)
                                    Using filestream

                                    End Using
                                End If



                                ' strreturn(1) here holds the failing rows as XML; their count
                                ' goes into the V002 message. When no rows come back, rowcnt stays
                                ' 0 and nothing is written.
                                dtbl = objTheDll.FnXMLToDS(strreturn(1), "")
                                If dtbl.Tables(0).Rows.Count > 0 Then
                                    rowcnt = dtbl.Tables(0).Rows.Count
                                End If
                                msg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(rowcnt.ToString(), objTTDepr.FNReadResource("V002", strLang, "MSG"))

                                Dim cnt As Integer

                                If System.IO.File.Exists(filnm) Then



                                    '--- Add file text.
                                    For cnt = 0 To rowcnt - 1
                                        ' Each failing row adds its Acctid and RowNumber to the
                                        ' message. The same text is appended as one line to the
                                        ' file, which is opened and closed again for each row.
                                        msg = msg + "\n" + "Acctid:" + dtbl.Tables(0).Rows(cnt)("Acctid") + "|" + "Row Number:" + dtbl.Tables(0).Rows(cnt)("RowNumber")

                                        strline = "Acctid:" + dtbl.Tables(0).Rows(cnt)("Acctid") + "|" + "Row Number:" + dtbl.Tables(0).Rows(cnt)("RowNumber")
                                        filewrt = System.IO.File.AppendText(filnm)
                                        filewrt.WriteLine(strline)
                                        filewrt.Close()
                                    Next
                                End If
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", msg, "")

                                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                            End If

                        End If
                End Select
                ' This second Select is separate from the first, so a view event never reaches the
                ' upload logic and an upload skips validation.
                Select Case ctrlname
                    Case "BTNBtnUpload"

                        ' The display field passed to each FnInsertUnAuth call below is empty.
                        StrDispFld = ""
                        If _ParentMnuId <> "" Then
                            ' When a parent menu is set, the queue is checked for a pending parent
                            ' record under the same key. A "0" result leads to inserting the
                            ' parent record, from _ParentXML, before this screen's own record.
                            strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)


                            If strreturn(0) = "0" Then

                                strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)

                                If strreturn(0) = "-1" Then

                                    ' The screen's own record is queued only after the parent
                                    ' insert returned "-1"; strscreenxml here is the FnDSToXML
                                    ' output without the angle-bracket replacement made in the
                                    ' view branch.
                                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)

                                    If Not strreturn(0) = "-1" Then
                                        valcnt = "0"
                                    End If
                                Else
                                    valcnt = "0"
                                End If
                            Else


                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)

                                If Not strreturn(0) = "-1" Then
                                    valcnt = "0"
                                End If
                            End If
                        Else


                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                valcnt = "0"
                            End If
                        End If

                        ' Slot 1 is replaced with the response XML regardless of the insert
                        ' results, so callers must read slot 0 for the outcome.
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                End Select


                ' For any other ctrlname, neither Select assigns strreturn, so its value from an
                ' earlier call is returned.
                FnCallFrmUIEvent = strreturn

            Catch Ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

        End Function
        ''' <summary>
        ''' Prepares a new screen. It parses the request, sets Valuedt in the first SAM_tPurpose row
        ''' to the business date held under EVBUSNSDT in the entity collections, and returns "-1"
        ''' with the resulting XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim ds As New DataSet
                Dim dsXtra As New DataSet
                Dim dsActPord As New DataSet

                Dim strvaldate As String
                ' This local array hides the field of the same name, so the returned array is new
                ' on every call.
                Dim StrRetLcl(2) As String
                Dim strScrMval As String
                ' ADO.NET uses DataSetName as the root element name when the set is written as
                ' XML.
                ds.DataSetName = "DETAIL"


                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strxml, dsXtra, ds, StrErrMsg)

                ' The request must already contain a SAM_tPurpose row; this line writes into row 0
                ' and does not add one.
                ds.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
                StrRetLcl(0) = "-1"
                StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRetLcl
            Catch Ex As Exception
                Throw
            Finally

            End Try


        End Function
        ''' <summary>
        ''' Returns the "Value" column of the first row that the sequence generator's GetNextValue
        ''' yields for the purpose and branch. It returns Nothing when the reply has no rows.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim ds As New DataSet
            Dim dsObj As New DataSet
            Dim strCurVal As String
            Try
                With objSeqGen
                    dsObj = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsObj.Tables(0).Rows.Count > 0 Then
                        strCurVal = CStr(dsObj.Tables(0).Rows(0)("Value"))
                        Return strCurVal
                    End If
                End With

            Catch Ex As Exception

                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Reads the event header (first table, first row) of the request into the fields used by
        ''' every public method, and loads the connection string. Columns missing from the header
        ''' raise an exception that is rethrown.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
            Try
                Dim DStmp As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, DStmp, DS, StrErrMsg)
                strScrID = CType(DStmp.Tables(0).Rows(0)("evScrId"), String)
                strUsrID = CType(DStmp.Tables(0).Rows(0)("evUsrId"), String)
                strLang = CType(DStmp.Tables(0).Rows(0)("evUsrBrwLang"), String)
                strOPRTN = CType(DStmp.Tables(0).Rows(0)("evOprtnTag"), String)
                strMnuID = CType(DStmp.Tables(0).Rows(0)("evMnuId"), String)
                strbusnsdt = CType(DStmp.Tables(0).Rows(0)("evBusnsDt"), String)
                strDtTime = CType(DStmp.Tables(0).Rows(0)("evDateTime"), String)
                ' Joins user, screen and request time and strips spaces, e.g. "AB" + "X1" + "12
                ' 34" gives "ABX11234".
                strUnqID = strUsrID + strScrID + (strDtTime)
                strUnqID = Replace(strUnqID, " ", "")
                StrOprBrId = CType(DStmp.Tables(0).Rows(0)("evBrId"), String)
                strConn = objBConfg.GetCnStr
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column named ItmName to SAM_tBrMst and sets it to ItmVal in each row.
        ''' ADO.NET throws if a column of that name already exists.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
                Dim i As Integer
                ' The row count comes from Tables(0), so every row of SAM_tBrMst is covered only
                ' when that is the first table.
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Reads the next sequence value and then calls SetNextValue with it. If the reply's
        ''' Changed column is not "0", its Value is returned instead. Example: current "105" with a
        ''' reply of Changed "1", Value "106" returns "106"; with Changed "0" it returns "105". It
        ''' returns Nothing when no table or row comes back.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim ds As New DataSet
            Dim dsObj As New DataSet
            Dim strCurVal As String
            Dim strNewVal As String
            Try
                With objSeqGen
                    dsObj = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsObj.Tables.Count > 0 Then
                        If dsObj.Tables(0).Rows.Count > 0 Then
                            strCurVal = CStr(dsObj.Tables(0).Rows(0)("Value"))
                            ds = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBrID), "")
                            If ds.Tables(0).Rows(0)("Changed") <> "0" Then
                                strCurVal = CStr(ds.Tables(0).Rows(0)("Value"))
                            End If
                            Return strCurVal
                        End If
                    End If
                End With

            Catch Ex As Exception

                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Returns list-box items for a purpose code as DataSet XML. It fills the class-level
        ''' ColnEntVar and ds fields from the request and passes two empty key/description
        ''' collections to the list lookup.
        ''' </summary>
        Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim Ds As New DataSet

            Dim colMainPKey As New Collection
            Dim ColMainKDesc As New Collection
            Try
                FnAssgnEvToStr(strxml, Me.ColnEntVar, Me.ds)
                objXMLMsg.FuncGetXMLString(strxml, Me.ColnEntVar, Me.ds, StrErrMsg, _ScrXmlSchema)
                Select Case strPurpose

                    Case "BSOPR"

                    Case "CY"

                End Select
                ' The component is initialised before each list lookup on this call.
                objsys.FuncInitComp()
                Ds = objsys.FnRtnListItem(strUnqID, strPurpose, colMainPKey, ColMainKDesc)
                Dim strds As String = objTheDll.FnDSToXML(Ds)
                FnRtnListItem = strds

            Catch Ex As Exception
                Throw
            Finally
                ' Only the local reference is cleared; the returned XML string has already been
                ' built.
                Ds = Nothing
            End Try

        End Function
#End Region

#Region "Properties"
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
        ''' <summary>
        ''' Stored as the parent's pending-record XML when an upload also queues a parent record.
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
        ''' Schema passed to FuncGetXMLString when requests are parsed; it has to be set before any
        ''' public method is called.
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
#End Region

    End Class
#End Region
End Namespace
