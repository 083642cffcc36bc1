' Handles the server side of an upload screen: page setup, viewing and validating an upload,
' queuing it as a pending (unauthorised) record, and approving or rejecting that record. Most
' public entry points first call FnAssgnEvToStr, which parses the event header into shared fields:
' user, screen, operation tag, menu, branch, connection string, and a unique id that keys the
' connection and transaction. They then load the screen XML through the ScrXmlSchema mapping and
' read the single SAM_tPurpose row. Its Purpose and DPurpose, joined as "Purpose|DPurpose", key
' the pending record in TTUnAuthorized. Results come back as a string array whose element 0 is a
' status and element 1 the rebuilt screen XML carrying the messages gathered in StrErrMsg; these
' shared fields are overwritten on every call.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Xml.Schema
Imports System.IO
Imports System.Data.SqlClient
Imports WELNONO.BL_SysAdmin
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Namespace OM_SysAdmin
    Public Class OM_RefinUpload

        ''' <summary>
        ''' Dim StrRet(2) gives three elements, 0 to 2; element 0 holds the status ("-1" where the
        ''' data layer succeeded) and element 1 the screen XML handed back to the caller.
        ''' </summary>
        Dim StrRet(2), StrLclRet(2) As String
        Dim strXML As String
        Dim strScrID As String
        Dim strUsrID As String
        Dim strOPRTN As String
        Dim strMnuID As String
        Dim StringXml As String
        ''' <summary>
        ''' Key of the pending record, built as Purpose, a pipe, then DPurpose; Purpose "P1" and
        ''' DPurpose "D1" give "P1|D1".
        ''' </summary>
        Dim strScrMVal As String
        Dim strTblName As String
        Dim strConn As String
        ''' <summary>
        ''' Built in FnAssgnEvToStr from user id, screen id and event date-time with spaces removed;
        ''' every connection, transaction and close call on objDATxn is keyed by it, so it must be
        ''' set before FuncCreateConnection.
        ''' </summary>
        Dim strUnqID As String
        Dim strPkid As String
        Dim StrMsgId As String
        Dim strDtTime As String
        Dim strscreenxml As String
        Dim ColnEntVar() As Collection
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' Starts as an empty ERRMSG element; FuncAppendMessage adds entries to it and
        ''' FuncSetXMLString embeds it in the returned screen XML.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Dim dsobj As New DataSet
        Dim ds As New DataSet
        Dim dssel As New DataSet
        Dim dsun As New DataSet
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
        ''' <summary>
        ''' When set through ParentMnuId, the upload button also queues a pending record under this
        ''' parent menu, using _ParentXML as its content.
        ''' </summary>
        Dim _ParentMnuId As String
        Dim _ParentScrId As String
        Dim _ParentXML As String
        Dim StrOprBrId As String
        Dim StrDispFld As String
        Dim dsStat As New DataSet
        Dim StrRetLcl(2) As String
        Dim Ret(2) As String
        Dim dsDesc, dsRtn, dsDes As New DataSet
        Dim StrCommitFld As String
        Dim StrEdit As String
        Dim StrBrName As String
        Dim StrBrRefCode As String
        Dim StrBrManager As String
        Dim StrDesignation As String
        Dim objBSyGen As New clsWELNONOGEN
        Dim objTheDll As New StrManip
        Dim objDraft As New DAL_Draft
        Dim objXMLMsg As New clsXMLMessage
        Dim objSeqGen As New DAComCon_SeqCreator
        Dim objuna As New TTUnAuthorized
        Dim objdal As New DAL_RefinUpload
        Dim objBSGen As New clsWELNONOGEN
        Dim objBConfg As New CBS_Config
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objbl As New BL_RefinUpload
        Dim objadd As New DAL_Address
        Dim objsys As New DAL_WELNONO.clsWELNONO
        Dim strreturn() As String
        Dim objTTDepr As New StrManip


        ''' <summary>
        ''' For operation tag "U", loads a pending record by the HDU_PK_ID in TBLCONTROLDEF and
        ''' returns it as screen XML with status "-1". The header parse has to run first, because it
        ''' sets strOPRTN, strUnqID and strConn, which the later lines read.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim DsetValues As DataSet

            Dim Returnds As New DataSet
            Dim strDsetDraft As String
            Try

                FnAssgnEvToStr(XMLStr, ColnEntVar, DsetValues)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DsetValues, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, Returnds, DsetValues, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' The dataset is turned back into XML, and the escaped angle brackets are restored
                ' so that embedded markup is held as markup rather than escaped text.
                strscreenxml = objTheDll.FnDSToXML(DsetValues)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                strScrMVal = CStr(DsetValues.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + DsetValues.Tables("SAM_tPurpose").Rows(0).Item("DPurpose"))
                Select Case strOPRTN
                    Case "U"
                        strPkid = DsetValues.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        Dim str(3) As String
                        str = objuna.FnGETUnAuth(strUnqID, strPkid)
                        ' The pending record is nested: str(1) parses to a dataset whose first
                        ' cell is itself the stored screen XML, so a second parse into dsun is
                        ' needed to get the screen data.
                        dsobj = objTheDll.FnXMLToDS(str(1), "")
                        dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                        ' Runs before FuncSetXMLString, so whatever it sets in ColnEntVar is
                        ' included in the screen XML built from dsun.
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                        StrRet(0) = "-1"
                        ' The connection is closed here because the early return skips the close
                        ' that follows the Select.
                        objDATxn.FuncCloseConnection(strUnqID)
                        Return StrRet
                End Select
                objDATxn.FuncCloseConnection(strUnqID)
            Catch ex As Exception
                ' The connection is closed and the exception is passed on to the caller.
                objDATxn.FuncCloseConnection(strUnqID)
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Handles approval ("A") and rejection ("R") of a pending upload, writing header and
        ''' detail through FnInsertHdrDetl inside a serializable transaction. The five SAM_tPurpose
        ''' values read below are passed on to that call.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Dim DsetValues As DataSet, Returnds As New DataSet
            Dim strAllowedBal, strDscRate, StrDesc, StrShrtName, strMsgCode As String
            Dim strRefCode, strUsrDflt, strWorkflow As String
            Dim ReturnAUth(2) As String
            Dim Returnaut(3) As String
            Try
                FnAssgnEvToStr(XMLStr, ColnEntVar, DsetValues)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DsetValues, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, Returnds, DsetValues, StrErrMsg)

                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strscreenxml = objTheDll.FnDSToXML(DsetValues)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                strScrMVal = CStr(DsetValues.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + DsetValues.Tables("SAM_tPurpose").Rows(0).Item("DPurpose"))
                Dim strPurpose As String
                Dim strDPurpose As String
                Dim strValuedt As String
                Dim strTotrows As String
                Dim strTotamt As String
                strPurpose = DsetValues.Tables("SAM_tPurpose").Rows(0).Item("Purpose")
                strDPurpose = DsetValues.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
                strValuedt = DsetValues.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
                strTotrows = DsetValues.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
                strTotamt = DsetValues.Tables("SAM_tPurpose").Rows(0).Item("Totamt")

                Dim SrtNo As String
                Select Case strOPRTN
                    Case "A"
                        ' One transaction covers FnApprove, FnInsertHdrDetl and FnDeleteUnAuth, so
                        ' they commit or roll back together.
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Quamelix_xSerializable)
                        ' The approval status decides the path: only "1" goes on to insert; "2" to
                        ' "5" each select a message id and commit as they stand.
                        ReturnAUth = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, (strDtTime))
                        StrRet(0) = ReturnAUth(0)


                        If ReturnAUth(0) = "1" Then

                            ' Replaces StrRet wholesale, so the status set just above is
                            ' overwritten by the data layer's result.
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strPurpose, strValuedt, strDPurpose, strTotrows, strTotamt, strOPRTN)
                            If StrRet(0) = "-1" Then
                                ' The pending record is removed inside the same transaction,
                                ' before the commit, so it disappears only if the insert is kept.
                                StrRetLcl = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If
                            ' On success, P023 is appended with StrRet(1) as its parameter, and
                            ' P003 is appended afterwards at the common step; on failure, only
                            ' V082 is appended.
                            If StrRet(0) = "-1" Then
                                strXML = StrRet(1)
                                strMsgCode = clsXMLMessage.FnAssgnMsgParam(strXML, objTheDll.FNReadResource("P023", strLang, "MSG"))
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsgCode, "")
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsetValues, StrErrMsg)
                                StrMsgId = "P003"

                            Else
                                StrMsgId = "V082"
                            End If
                        ElseIf ReturnAUth(0) = "2" Then
                            StrMsgId = "P003"
                        ElseIf ReturnAUth(0) = "3" Then
                            StrMsgId = "P009"
                        ElseIf ReturnAUth(0) = "4" Then
                            StrMsgId = "P010"
                        ElseIf ReturnAUth(0) = "5" Then
                            StrMsgId = "P007"

                        End If
                        ' For status "1" the transaction has already been committed or rolled back
                        ' above; every other status still holds it open, so it is committed here.
                        If ReturnAUth(0) <> "1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                        End If

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objTheDll.FNReadResource(StrMsgId, strLang, "MSG"), "")

                    ' Rejection calls FnReject and FnInsertHdrDetl, with tag "R", in one
                    ' transaction. A "-1" from the insert commits with message P004; anything else
                    ' rolls back with V082.
                    Case "R"
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Quamelix_xSerializable)

                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)


                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strPurpose, strValuedt, strDPurpose, strTotrows, strTotamt, strOPRTN)
                        If StrRet(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        Else

                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                        End If


                End Select
                ' Rebuilds the screen XML so that it carries every message appended during the
                ' call.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsetValues, StrErrMsg)

                objDATxn.FuncCloseConnection(strUnqID)
                Return StrRet
            Catch ex As Exception

                ' The exception is passed on to the caller after the rollback
                ' and close.
                objDATxn.FuncRollbackTransaction(strUnqID)
                objDATxn.FuncCloseConnection(strUnqID)
                Throw

            End Try
        End Function
        ''' <summary>
        ''' Dispatches on ctrlname. "BTNBtnView" checks the value date and runs the upload
        ''' validation, writing failing rows to the file filnm. "BTNBtnUpload" queues the screen,
        ''' and optionally its parent, as pending records. The shared strreturn array is what gets
        ''' returned.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
            Dim DSetvalues, retuds As DataSet
            Dim FlagBlkDtl As Boolean
            Dim StrMsg, strUsrDflt As String
            Dim ColFindVar() As Collection
            Dim ClientCode As String
            retuds = New DataSet
            Dim cnt As Integer
            Dim strXml As String
            Dim dsd As DataSet
            Dim StrValueDt, strText, strvalue As String
            Dim inrows As Integer
            Try
                FnAssgnEvToStr(xmlstr, ColnEntVar, DSetvalues)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DSetvalues, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(xmlstr, retuds, DSetvalues, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                strscreenxml = objTheDll.FnDSToXML(DSetvalues)
                StrValueDt = CStr(DSetvalues.Tables("SAM_tPurpose").Rows(0).Item("Valuedt"))
                strScrMVal = CStr(DSetvalues.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + DSetvalues.Tables("SAM_tPurpose").Rows(0).Item("DPurpose"))

                If ctrlname = "BTNBtnView" Then
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    ' A "0" from the value-date check stops the call: V002 is appended with "Value
                    ' Date" as its parameter, and status "0" is returned with the screen XML.
                    StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, StrValueDt)
                    If StrLclRet(0) = "0" Then
                        StrMsg = clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", StrMsg, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSetvalues, StrErrMsg)
                        objDATxn.FuncCloseConnection(strUnqID)
                        Return StrLclRet

                    End If

                    ' Validation runs on the unescaped screen XML; "-1" just rebuilds the screen,
                    ' while any other status carries the failing rows as XML in element 1.
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                    If strreturn(0) = "-1" Then

                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSetvalues, StrErrMsg)
                    Else
                        Dim Fs As FileStream = Nothing

                        ' The report file is deleted and recreated empty, and the handle from
                        ' File.Create is disposed at once so that AppendText can open the file
                        ' later.
                        If File.Exists(filnm) Then
                            File.Delete(filnm)
                        End If
                        If Not File.Exists(filnm) Then
                            Fs = File.Create(filnm)
                            Using (Fs)

                            End Using
                        End If
                        dsd = objTheDll.FnXMLToDS(strreturn(1), "")
                        ' inrows stays 0 when there are no rows, so the message parameter is then
                        ' "0"; three failing rows give "3" and three appended lines.
                        If dsd.Tables(0).Rows.Count > 0 Then

                            inrows = (dsd.Tables(0).Rows.Count)
                        End If
                        StrMsg = clsXMLMessage.FnAssgnMsgParam(CStr(inrows), objTTDepr.FNReadResource("V002", strLang, "MSG"))
                        If File.Exists(filnm) Then


                            For i As Integer = 0 To inrows - 1
                                ' VB strings have no escape sequences, so "\n" goes into the
                                ' message as a backslash followed by n.
                                StrMsg = StrMsg + "\n" + "Consumer Code:" + dsd.Tables(0).Rows(i).Item("Pk_Id") + "|" + "Row Number:" + dsd.Tables(0).Rows(i).Item("Pk_Id")
                                strText = ("Consumer Code:") + dsd.Tables(0).Rows(i).Item("Pk_Id") + "|" + "Row Number:" + dsd.Tables(0).Rows(i).Item("Pk_Id")
                                ' A writer is opened and closed for each row, so no handle stays
                                ' open on the file between iterations.
                                Dim file As StreamWriter = System.IO.File.AppendText(filnm)

                                file.WriteLine(strText)

                                file.Close()
                            Next
                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", StrMsg, "")
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSetvalues, StrErrMsg)
                    End If

                End If


                If ctrlname = "BTNBtnUpload" Then
                    StrDispFld = ""
                    ' One RepeatableRead transaction covers the one or two pending-record inserts
                    ' below, so either both are kept or neither is.
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)

                    ' With a parent menu set, the parent's pending record is inserted only when
                    ' FnFetchFrmUnAuth returns "0", and this screen's record is inserted only
                    ' after the parent insert returns "-1"; otherwise only this screen's record is
                    ' inserted.
                    If Not _ParentMnuId = "" Then

                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        If strreturn(0) = "0" Then

                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then


                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)

                                If Not strreturn(0) = "-1" Then

                                    StrMsg = "0"
                                End If
                            Else
                                StrMsg = "0"
                            End If

                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then

                                StrMsg = "0"
                            End If

                        End If

                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then

                            StrMsg = "0"
                        End If

                    End If
                    ' StrMsg is local and starts unset, so it equals "0" only when an insert above
                    ' did not return "-1"; that case rolls back, and all others commit.
                    If StrMsg = "0" Then
                        objDATxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' Element 0 keeps the status of the last insert call; element 1 becomes the
                    ' screen XML.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSetvalues, StrErrMsg)

                End If
                objDATxn.FuncCloseConnection(strUnqID)
                Return (strreturn)

            Catch ex As Exception
                objDATxn.FuncCloseConnection(strUnqID)
                Throw
            End Try


        End Function

        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

        End Function
        ''' <summary>
        ''' Prepares the initial screen without opening a connection: the value date is defaulted to
        ''' the business date held under EVBUSNSDT in the entity collection, and status "-1" is
        ''' returned with the screen XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim DsetInit As New DataSet
                Dim DsetValues As New DataSet
                Dim drowValues As DataRow
                Dim StrRetCollect(2) As String


                DsetInit.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DsetInit, StrErrMsg, _ScrXmlSchema)

                objXMLMsg.FuncGetXMLString(strxml, DsetValues, DsetInit, StrErrMsg)
                DsetInit.Tables("SAM_tPurpose").Rows(0).Item("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")

                StrRetCollect(0) = "-1"
                StrRetCollect(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsetInit, StrErrMsg)
                Return StrRetCollect
            Catch
                Throw
            End Try
        End Function

#Region "Private Function"

        ''' <summary>
        ''' Reads the next sequence value for the purpose and branch without advancing it. It
        ''' returns the first row's Value, or nothing when no row comes back.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim AutoId As String
            Dim DsGet As New DataSet
            Dim dsr As New DataSet
            Try

                With objSeqGen
                    DsGet = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If DsGet.Tables(0).Rows.Count > 0 Then
                        AutoId = CStr(DsGet.Tables(0).Rows(0).Item("Value"))
                        Return AutoId
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Reads the first row of the first table of the event dataset; every column named here
        ''' must be present in it. User "U1", screen "S9" and date-time "A B" give the unique id
        ''' "U1S9AB".
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                Dim dsEvent As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, dsEvent, DS, StrErrMsg)
                strScrID = dsEvent.Tables(0).Rows(0).Item("evScrId")
                strUsrID = dsEvent.Tables(0).Rows(0).Item("evUsrId")
                strLang = dsEvent.Tables(0).Rows(0).Item("evUsrBrwLang")
                strOPRTN = dsEvent.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = dsEvent.Tables(0).Rows(0).Item("evMnuId")
                strbusnsdt = dsEvent.Tables(0).Rows(0).Item("evBusnsDt")
                strDtTime = dsEvent.Tables(0).Rows(0).Item("evDateTime")
                strUnqID = strUsrID + strScrID + strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                StrOprBrId = dsEvent.Tables(0).Rows(0).Item("evBrId")
                ' The connection string is read from configuration on every call, so a change in
                ' configuration takes effect on the next event.
                strConn = objBConfg.GetCnStr

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column named ItmName to SAM_tBrMst and fills it with the same value in
        ''' each row. DataColumnCollection.Add throws if a column of that name already exists.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim intIdx As Integer
            Dim NewCol As DataColumn
            Try
                DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
                For intIdx = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tBrMst").Rows(intIdx).Item(ItmName) = ItmVal.ToString
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Gets the next sequence value and then calls SetNextValue with it. When the reply's
        ''' Changed is not "0", the Value from that reply is used instead; next "7" with Changed "1"
        ''' and Value "8" returns "8". It returns nothing if no table or row comes back.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim AutoId As String
            Dim DsGet As New DataSet
            Dim dsr As New DataSet
            Try

                With objSeqGen
                    DsGet = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If DsGet.Tables.Count > 0 Then
                        If DsGet.Tables(0).Rows.Count > 0 Then
                            AutoId = CStr(DsGet.Tables(0).Rows(0).Item("Value"))
                            dsr = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, AutoId, strPurpose, "", strBrID), "")

                            If dsr.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                AutoId = CStr(dsr.Tables(0).Rows(0).Item("Value"))
                            End If
                            Return AutoId
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Parses the header and screen XML so that strUnqID is set, then asks clsWELNONO for the
        ''' list items of strPurpose, passing empty entity and key collections. The result is
        ''' returned as dataset XML.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim colEnt As New Collection
            Dim dsListItem As New DataSet
            Dim colKey As New Collection
            Dim DsRBICode As New DataSet
            Dim Fetchxml As String
            Try

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                Select Case strPurpose
                    Case "BSOPR"

                    Case "CY"

                End Select

                ' Called just before FnRtnListItem on the same object.
                objsys.FuncInitComp()

                dsListItem = objsys.FnRtnListItem(strUnqID, strPurpose, colEnt, colKey)

                Fetchxml = objTheDll.FnDSToXML(dsListItem)
                Fetchxml = Fetchxml


                Return Fetchxml

            Catch ex As Exception
                Throw
            Finally

                ' The return value has already been built from the dataset, so clearing the
                ' reference here does not affect what the caller receives.
                dsListItem = Nothing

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
        ''' A non-empty value makes the upload button also queue a pending record under this menu.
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
        ''' Stored as the screen XML of the parent's pending record when the upload button queues
        ''' it.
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
        ''' Schema mapping passed to FuncGetXMLString when FnFetchFrmDB, FnSetToDB,
        ''' FnCallFrmUIEvent, FnInitPage and FnRtnListItem load the screen XML.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                ScrXmlSchema = _ScrXmlSchema
            End Get
            Set(ByVal strVal As String)
                _ScrXmlSchema = strVal
            End Set
        End Property
        Public Property ScrXmlCaption() As String
            Get
                ScrXmlCaption = _ScrXmlCaption
            End Get
            Set(ByVal strVal As String)
                _ScrXmlCaption = strVal
            End Set
        End Property

    End Class
End Namespace
