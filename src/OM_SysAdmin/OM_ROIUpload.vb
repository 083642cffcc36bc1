#Region " Imports "

Imports System.IO
Imports System.Math
Imports System.decimal
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Globalization.CultureInfo
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_SysAdmin
Imports WELNONO.WELNONOGEN
Imports WELNONO.Errorhandler

#End Region

Namespace OM_SysAdmin
#Region " Class Definition "
    ''' <summary>
    ''' Serves one upload screen's round trips: initial load, the View and Upload buttons, approve
    ''' or reject, and fetching a pending record. Its fields carry per-request state between
    ''' methods. Each public entry point except FnInitPage first calls FnAssgnEvToStr, which fills
    ''' strUnqID, strConn, strOPRTN, strLang, strMnuID and StrOprBrId for the steps that follow.
    ''' </summary>
    Public Class OM_ROIUpload
        ''' <summary>
        ''' Each array declared with (2) has three slots, 0 to 2; by the convention used here, slot
        ''' 0 holds a status code and slot 1 holds the screen XML returned to the caller.
        ''' </summary>
        Dim StrRet(2), StrLclRet(2), strXML, strScrID, strUsrID, strOPRTN, strMnuID As String
        Dim StringXml, strScrMVal, strTblName, strConn, strUnqID, strPkid As String
        Dim StrMsgId, strDtTime, strscreenxml As String

        Dim ColnEntVar() As Collection
        Dim _ScrXmlSchema As String
        Dim _ScrXmlCaption As String

        ''' <summary>
        ''' Starts as an empty ERRMSG element, and messages are added to it through
        ''' FuncAppendMessage; this class never sets it back to the empty element.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

        Dim dsobj As New DataSet
        Dim ds As New DataSet
        Dim dssel As New DataSet
        Dim dsun As New DataSet
        Dim TxnFlag As Boolean
        Dim StrBrid As String
        Dim str(2) As String
        Dim StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per As String
        Dim strOptionType, StrCusId As String
        Dim strLang, strbusnsdt As String
        Dim _ParentMnuId, _ParentScrId, _ParentXML As String
        Dim StrOprBrId, StrDispFld As String
        Dim dsStat As New DataSet
        Dim StrRetLcl(2) As String
        Dim Ret(2) As String
        Dim dsDesc As New DataSet
        Dim StrCommitFld As String
        Dim dsRtn As New DataSet, dsDes As New DataSet
        Dim StrEdit, StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String


        Dim objBSyGen As New clsWELNONOGEN
        Dim objTheDll As New StrManip
        Dim objDraft As New DAL_Draft
        Dim objXMLMsg As New clsXMLMessage
        Dim objSeqGen As New DAComCon_SeqCreator
        Dim objuna As New TTUnAuthorized
        Dim objdal As New DAL_ROIUpload
        Dim objBSGen As New clsWELNONOGEN
        Dim objBConfg As New CBS_Config
        Dim objDATxn As New DAComCon
        Dim objbl As New BL_ROIUpload
        Dim objadd As New DAL_Address
        Dim objsys As New clsWELNONO
        Dim strreturn As String()
        Dim objTTDepr As New StrManip
#End Region

#Region " Public Functions "

        ''' <summary>
        ''' Opens a connection, rebuilds the screen XML and derives the record key. It returns a
        ''' result only for operation tag "U": the pending record is loaded, unpacked and returned
        ''' with status "-1". For any other tag the Select matches nothing, the function ends
        ''' without an explicit Return, and the caller receives Nothing.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim DSet As DataSet, Ret() As String
            Dim dsrest As New DataSet
            Try
                ' Must run before anything else, because strUnqID, strConn and strOPRTN used below
                ' are only set here.
                FnAssgnEvToStr(XMLStr, ColnEntVar, DSet)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, dsrest, DSet, StrErrMsg)

                ' The connection is registered under strUnqID; the Finally block closes it under
                ' the same key, whichever path is taken.
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                strscreenxml = objTheDll.FnDSToXML(DSet)

                ' Turns escaped angle brackets back into literal ones, so that text such as
                ' "&lt;A&gt;" inside the serialised DataSet becomes "<A>".
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                ' The record key is Purpose and DPurpose joined by a pipe; for example "SAL" and
                ' "Salary" give "SAL|Salary". The same key identifies the pending record in every
                ' approve, reject and insert call.
                strScrMVal = DSet.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + DSet.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

                Select Case strOPRTN
                    Case "U"
                        ' Needs a TBLCONTROLDEF table with at least one row; otherwise the indexer
                        ' throws and the exception is rethrown to the caller.
                        strPkid = DSet.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                        Ret = objuna.FnGETUnAuth(strUnqID, strPkid)
                        ' The stored record is nested XML: Ret(1) is parsed first, and the first
                        ' cell of its first table holds a second XML document, which is parsed
                        ' into dsun.
                        dsobj = objTheDll.FnXMLToDS(Ret(1), "")
                        dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                End Select
            Catch Ex As Exception
                ' Rethrows with the original stack trace; the connection is still closed in
                ' Finally.
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Authorises or rejects a pending upload. "A" runs FnApprove and, on approval code "1",
        ''' writes the header and detail in one RepeatableRead transaction. "R" runs FnReject and
        ''' writes the header with tag "R". Any exception rolls back and is rethrown.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Dim DSet As DataSet, Ret(), RetStr, strValdet, StrMsg As String
            Dim dsfld As New DataSet
            Dim StrDelRet() As String
            Dim Purpose As String
            Dim strshtdes As String, strEffDate As String, strTotRows As String, strTotAmt As String
            Try
                FnAssgnEvToStr(XMLStr, ColnEntVar, DSet)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, dsfld, DSet, StrErrMsg)

                objDATxn.FuncCreateConnection(strUnqID, strConn)

                strscreenxml = objTheDll.FnDSToXML(DSet)

                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                strScrMVal = DSet.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + DSet.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

                ' These assignments convert column values to String, so a DBNull in Purpose,
                ' Valuedt, Totrows, Totamt or DPurpose makes the method throw before any
                ' transaction starts.
                Purpose = DSet.Tables("SAM_tPurpose").Rows(0).Item("Purpose")
                strEffDate = DSet.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
                strTotRows = DSet.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
                strTotAmt = DSet.Tables("SAM_tPurpose").Rows(0).Item("Totamt")


                strshtdes = DSet.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")


                Select Case strOPRTN

                    Case "A"
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)

                        Ret = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                        StrRet(0) = Ret(0)

                        If Ret(0) = "1" Then
                            ' StrRet is replaced as a whole, so from here on StrRet(0) is the
                            ' insert status, not the approval code.
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, strEffDate, strshtdes, strTotRows, strTotAmt, strOPRTN)
                            If StrRet(0) = "-1" Then
                                ' The pending record is deleted only after a successful insert,
                                ' inside the same transaction, so the insert and the delete commit
                                ' together.
                                StrDelRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If
                            If StrRet(0) = "-1" Then
                                RetStr = StrRet(1)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", clsXMLMessage.FnAssgnMsgParam(RetStr, objTheDll.FNReadResource("P023", strLang)))
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, StrErrMsg)
                                Return StrRet
                            Else
                                strValdet = "V082"
                            End If

                        ElseIf Ret(0) = "2" Then
                            ' Approval codes 2 to 5 each map to one process message, for example
                            ' "3" gives P009; none of them runs the insert.
                            strValdet = "P003"
                        ElseIf Ret(0) = "3" Then
                            strValdet = "P009"
                        ElseIf Ret(0) = "4" Then
                            strValdet = "P010"
                        ElseIf Ret(0) = "5" Then
                            strValdet = "P007"
                        End If
                        If Ret(0) <> "1" Then objDATxn.FuncCommitTransaction(strUnqID)
                        ' Reached for code "1" only when the insert failed, which gives V082, and
                        ' for every other approval code.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strValdet, "PROCESS", objTheDll.FNReadResource(strValdet, strLang))

                    Case "R"

                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)

                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        ' Commit or rollback depends only on this insert's status; the FnReject
                        ' result held in StrLclRet is not checked.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, strEffDate, strshtdes, strTotRows, strTotAmt, strOPRTN)
                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang))
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang))
                        End If
                End Select

                ' StrRet(0) holds the last status set above, and slot 1 gets the screen XML with
                ' all messages collected so far.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, StrErrMsg)

                Return StrRet

            Catch Ex As Exception

                ' Undoes any partial approve or reject work before the exception goes back to the
                ' caller.
                objDATxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Handles two buttons. BTNBtnView checks the value date and then the uploaded rows,
        ''' writing each failing row to the file filnm. BTNBtnUpload stores the screen as a pending
        ''' record, together with a parent record when one is set. The result is the class field
        ''' strreturn, so a call with any other control name returns whatever that field held from
        ''' an earlier call.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
            Dim DSet As DataSet
            Dim ds2 As New DataSet
            Dim strval As String
            Dim RetStr, StrCommitFld, strdate As String
            Dim fs As FileStream = Nothing
            Dim mycount As Integer
            Dim i As Integer

            Try
                FnAssgnEvToStr(xmlstr, ColnEntVar, DSet)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DSet, StrErrMsg, _ScrXmlSchema)

                objXMLMsg.FuncGetXMLString(xmlstr, ds2, DSet, StrErrMsg)

                objDATxn.FuncCreateConnection(strUnqID, strConn)

                strscreenxml = objTheDll.FnDSToXML(DSet)

                strdate = DSet.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
                strScrMVal = DSet.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + DSet.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

                ' Only the View branch replaces the escaped angle brackets; the Upload branch
                ' stores strscreenxml exactly as FnDSToXML produced it.
                If ctrlname = "BTNBtnView" Then
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    ' A status of "0" rejects the value date, and the method returns at once with
                    ' V002 filled in with "Value Date".
                    StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, strdate)
                    If StrLclRet(0) = "0" Then
                        RetStr = clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", RetStr)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' A status of "-1" means no failing rows, and the returned array is passed
                    ' back with only its XML slot replaced.
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                    If strreturn(0) = "-1" Then

                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, StrErrMsg)

                    Else
                        ' The file is deleted and then recreated empty. Disposing the stream
                        ' straight away leaves the file closed, so the appends below can open it.
                        If File.Exists(filnm) Then
                            System.IO.File.Delete(filnm)
                        End If
                        If Not File.Exists(filnm) Then

                            fs = File.Create(filnm)
                            Using fs

                            End Using
                        End If

                        ' strreturn(1) carries one row per failing entry, each with Consumercode
                        ' and RowNumber columns.
                        Dim dsfiledet = objTheDll.FnXMLToDS(strreturn(1), "")


                        ' mycount stays 0 when there are no rows, so the loop below runs no times.
                        ' The first table must exist, or this line throws.
                        If dsfiledet.Tables(0).Rows.Count > 0 Then
                            mycount = dsfiledet.Tables(0).Rows.Count
                        End If
                        ' The row count is substituted into the V002 text; for example, 3 failing
                        ' rows put "3" into the message.
                        RetStr = clsXMLMessage.FnAssgnMsgParam(mycount.ToString, objTTDepr.FNReadResource("V002", strLang))

                        If File.Exists(filnm) Then

                            For i = 0 To (mycount - 1)
                                ' In Visual Basic, "\n" is the two characters backslash and n, not
                                ' a newline. A row with code C1 at row 5 appends "\nConsumer
                                ' Code:C1|Row Number:5".
                                RetStr = RetStr + "\n" + "Consumer Code:" + dsfiledet.Tables(0).Rows(i).Item("Consumercode") + "|" + "Row Number:" + dsfiledet.Tables(0).Rows(i).Item("RowNumber")
                                strval = "Consumer Code:" + dsfiledet.Tables(0).Rows(i).Item("Consumercode") + "|" + "Row Number:" + dsfiledet.Tables(0).Rows(i).Item("RowNumber")
                                ' The file is opened in append mode and closed for every row, so
                                ' each line is on disk before the next one is written.
                                Dim sw As IO.StreamWriter = File.AppendText(filnm)
                                sw.WriteLine(strval)
                                sw.Close()

                            Next
                        End If

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", RetStr)
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, StrErrMsg)

                    End If

                End If

                If ctrlname = "BTNBtnUpload" Then
                    StrDispFld = ""
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)

                    ' ParentMnuId must be set through its property before this call. In Visual
                    ' Basic, Nothing compares equal to "", so an unset parent also skips this
                    ' branch.
                    If _ParentMnuId <> "" Then
                        ' A status of "0" means no pending record exists for the parent under this
                        ' key. The parent is then inserted first with _ParentXML, and the child
                        ' only if the parent insert succeeds.
                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        If strreturn(0) = "0" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                ' This StrCommitFld is the local declared in this method, not the
                                ' field of the same name. It stays Nothing unless any insert
                                ' returns something other than "-1".
                                If strreturn(0) <> "-1" Then StrCommitFld = "0"
                            Else
                                ' When the parent insert fails, the child insert is skipped and
                                ' the whole transaction is rolled back.
                                StrCommitFld = "0"
                            End If
                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then StrCommitFld = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then StrCommitFld = "0"
                    End If
                    ' Parent and child records are therefore committed together or not at all.
                    If StrCommitFld = "0" Then
                        objDATxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' strreturn(0) keeps the status of the last insert attempted, and slot 1 is
                    ' replaced with the screen XML.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSet, StrErrMsg)

                End If
                Return strreturn
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

        End Function
#End Region

#Region "Initialisation"

        ''' <summary>
        ''' Loads the screen XML into a DataSet named DETAIL and defaults Valuedt to the business
        ''' date held under EVBUSNSDT. It returns "-1" and the screen XML, without opening a
        ''' connection.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim ds As New DataSet
                Dim ds2 As New DataSet
                Dim dsnew As New DataSet
                Dim StrRetDet(2) As String
                ds.DataSetName = "DETAIL"

                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strxml, ds2, ds, StrErrMsg)

                ' Needs SAM_tPurpose to have at least one row; an empty table makes this line
                ' throw.
                ds.Tables("SAM_tPurpose").Rows(0).Item("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
                StrRetDet(0) = "-1"
                StrRetDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                Return StrRetDet
            Catch Ex As Exception
                Throw
            End Try
        End Function


#End Region

#Region " Private Function "
        ''' <summary>
        ''' Asks the sequence generator for the next value for this purpose and branch, and returns
        ''' the Value column of the first row. When there are no rows, the function ends without a
        ''' Return and gives Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim DsRow As DataSet
                DsRow = New DataSet
                Dim objTxn As New DataSet
                Dim StrBrCode As String
                Dim objSeq As DAComCon_SeqCreator = objSeqGen
                DsRow = objTheDll.FnXMLToDS(objSeq.GetNextValue(strUnqID, strPurpose, strBrID))
                If DsRow.Tables(0).Rows.Count > 0 Then
                    StrBrCode = DsRow.Tables(0).Rows(0).Item("Value")
                    Return StrBrCode
                End If
                objSeq = Nothing
            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Reads the event header from the first row of the first table in the parsed XML into the
        ''' class fields used by every other method. DS is passed on to FuncGetXMLString.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                Dim xDs As New DataSet

                objXMLMsg.FuncGetXMLString(strXML, xDs, DS, StrErrMsg)

                strScrID = xDs.Tables(0).Rows(0).Item("evScrId")
                strUsrID = xDs.Tables(0).Rows(0).Item("evUsrId")
                strLang = xDs.Tables(0).Rows(0).Item("evUsrBrwLang")
                strOPRTN = xDs.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = xDs.Tables(0).Rows(0).Item("evMnuId")
                strbusnsdt = xDs.Tables(0).Rows(0).Item("evBusnsDt")
                strDtTime = xDs.Tables(0).Rows(0).Item("evDateTime")
                ' Builds the per-request key from user, screen and timestamp with spaces removed;
                ' for example "U1", "S9" and "T 1" give "U1S9T1". It names both the connection and
                ' the transaction.
                strUnqID = strUsrID + strScrID + strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                StrOprBrId = xDs.Tables(0).Rows(0).Item("evBrId")
                ' The connection string is read from configuration again on every call.
                strConn = objBConfg.GetCnStr
            Catch Ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column named ItmName to SAM_tBrMst and writes ItmVal into it. The loop
        ''' counts rows of the first table in DSet, so every row is filled only when SAM_tBrMst is
        ''' that table. Adding a column name that already exists throws.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

            Try
                Dim I As Integer
                DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, System.Type.GetType("System.String"))
                For I = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tBrMst").Rows(I).Item(ItmName) = ItmVal.ToString
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Reads the next sequence value and then passes it to SetNextValue. If SetNextValue
        ''' reports Changed other than "0", the value it returns is used instead. With no tables or
        ''' rows, the function ends without a Return and gives Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim DsRow As DataSet, DsRow1 As DataSet
            Try
                DsRow = New DataSet
                DsRow1 = New DataSet

                Dim StrBrCode As String
                Dim objSeq As DAComCon_SeqCreator = objSeqGen
                DsRow = objTheDll.FnXMLToDS(objSeq.GetNextValue(strUnqID, strPurpose, strBrID))

                If DsRow.Tables.Count > 0 Then
                    If DsRow.Tables(0).Rows.Count > 0 Then
                        StrBrCode = DsRow.Tables(0).Rows(0).Item("Value")
                        DsRow1 = objTheDll.FnXMLToDS(objSeq.SetNextValue(strUnqID, StrBrCode, strPurpose, "", strBrID))

                        If DsRow1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            StrBrCode = DsRow1.Tables(0).Rows(0).Item("Value")
                        End If
                        Return StrBrCode
                    End If
                End If
                objSeq = Nothing
            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function
#End Region

#Region " Public Functions "
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim strRetXml As String
            Dim DSorder As DataSet = New DataSet

            Dim lst As New Collection
            Dim lst1 As New Collection

            Try
                ' Fills the class-level ds, not a local, and sets strUnqID, which the list call
                ' below needs.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                ' Both cases are empty, so strPurpose does not change anything before the list
                ' call.
                Select Case strPurpose
                    Case "BSOPR"
                    Case "CY"
                End Select
                objsys.FuncInitComp()
                ' Both collections passed here are new and empty.
                DSorder = objsys.FnRtnListItem(strUnqID, strPurpose, lst1, lst)
                strRetXml = objTheDll.FnDSToXML(DSorder)

                Return strRetXml
            Catch ex As Exception
                Throw
            Finally
                ' Runs after the return value has already been built, so clearing DSorder does not
                ' affect the returned string.
                DSorder = Nothing
            End Try
        End Function
#End Region

#Region " Properties "
        Public Property ParentScrId() As String
            Get
                Return (_ParentScrId)
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
        ''' <summary>
        ''' Read by the BTNBtnUpload branch; a non-empty value causes a parent pending record to be
        ''' created first when none exists.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return (_ParentMnuId)
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
        ''' <summary>
        ''' The screen XML stored for the parent pending record when the Upload branch inserts one.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return (_ParentXML)
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
        ''' <summary>
        ''' Passed to every FuncGetXMLString call that also takes ColnEntVar, so it should be set
        ''' before any public method is called.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return (_ScrXmlSchema)
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        Public Property ScrXmlCaption() As String
            Get
                Return (_ScrXmlCaption)
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property
#End Region

    End Class
End Namespace
