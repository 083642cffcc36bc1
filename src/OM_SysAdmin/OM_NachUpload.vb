Imports WELNONO.BL_SysAdmin
Imports DAL_SysAdmin
Imports WELNONO.DAL_SysAdmin

Namespace OM_SysAdmin
''' <summary>
''' Drives the upload screen for one request at a time. Each public entry copies the request header
''' into instance fields, opens a connection named by a per-request id, acts on the operation tag or
''' button name, and returns a string array. Element 0 of that array is a status, and element 1 is
''' the screen XML rebuilt with the accumulated messages.
''' </summary>
Public Class OM_NachUpload

    ''' <summary>
    ''' Shared reply array. "-1" in element 0 is treated as success throughout this class. Only
    ''' slots 0 and 1 are used.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String

    Dim strXML As String
    ''' <summary>
    ''' The request-context fields that follow are overwritten by FnAssgnEvToStr on every public
    ''' call, so they always describe the latest request handled by this instance.
    ''' </summary>
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    ''' <summary>
    ''' Key of the pending record, built as Purpose + "|" + DPurpose from row 0 of SAM_tPurpose. For
    ''' example, Purpose "ABC" and DPurpose "X" give "ABC|X".
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' User id + screen id + timestamp with spaces removed. It names the connection and transaction
    ''' for the current call.
    ''' </summary>
    Dim strUnqID As String
    Dim strPkid As String
    Dim StrMsgId As String
    Dim strDtTime As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Filled when the request XML is parsed, then handed back to FuncSetXMLString so the reply
    ''' carries the same entity values.
    ''' </summary>
    Dim ColnEntVar() As Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Passed to every schema-aware parse call, so it needs to be set through ScrXmlSchema before
    ''' the public methods run.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    ''' <summary>
    ''' Message container that FuncAppendMessage extends. Each reply embeds its current content.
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
    Dim StrMinsalary, StrNo_Times As String
    Dim StrTax_Per As String
    Dim strOptionType As String
    Dim StrCusId As String
    Dim strLang As String
    Dim strbusnsdt As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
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
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_NachUpload
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_SysAdmin.BL_NachUpload
    Private objadd As New DAL_Address
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' For operation tag "U", loads the pending record whose key is HDU_PK_ID in TBLCONTROLDEF and
    ''' returns its saved screen XML with status "-1". Any other tag closes the connection and
    ''' returns no array.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ds As DataSet
        Dim MsgXML As New DataSet
        Dim dsUnAuth As DataSet
        Dim strUnauth As String()
        Try

            ' Must run first, because it sets strUnqID and strConn, which the connection call two
            ' lines below depends on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, MsgXML, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            ' Only these two entities are turned back into angle brackets, so nested markup in the
            ' screen XML becomes literal again. Other entities stay escaped.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Select Case strOPRTN
                Case Is = "U"
                    strPkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnauth = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' Element 1 of the lookup result is XML. The first cell of its first table is
                    ' itself the screen XML stored at upload, so it is parsed a second time into
                    ' dsun.
                    dsobj = objTheDll.FnXMLToDS(strUnauth(1), "")
                    dsun = objTheDll.FnXMLToDS(CStr(dsobj.Tables(0).Rows(0)(0)), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    ' The reply is built from the stored record (dsun), not from the incoming
                    ' screen, so the user sees what is awaiting approval.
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
    ''' Approves (tag "A") or rejects (tag "R") a pending upload. Both work inside one
    ''' read-committed transaction, so the header/detail insert and the pending-record change commit
    ''' or roll back together.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim ds As DataSet
        Dim MsgXML As New DataSet
        Dim dsUnAuth As DataSet
        Dim strUnauth() As String
        Dim strValErr As String
        Dim strtblname As String
        Dim StrCode As String

        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, MsgXML, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            ' Header values come from row 0 of SAM_tPurpose and are passed as strings to
            ' FnInsertHdrDetl.
            Dim purpose As String = ds.Tables("SAM_tPurpose").Rows(0)("Purpose")
            Dim totalamnt As String = ds.Tables("SAM_tPurpose").Rows(0)("Totamt")
            Dim Totrows As String = ds.Tables("SAM_tPurpose").Rows(0)("Totrows")
            Dim DPurpose As String = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Dim valuedt As String = ds.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            Select Case strOPRTN

                Case Is = "A"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    Dim GetData() As String
                    ' Only status "1" lets the approval proceed to the insert. Statuses 2 to 5
                    ' each map to a message code below.
                    GetData = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If GetData(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, purpose, valuedt, DPurpose, Totrows, totalamnt, strOPRTN)

                        ' On a successful insert, the pending record is deleted before the commit,
                        ' inside the same transaction, so an approved upload cannot stay pending.
                        If StrRet(0) = "-1" Then
                            strUnauth = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        ' Success returns immediately with a process message appended. A failed
                        ' insert instead sets V082 and falls through to the shared message step.
                        If StrRet(0) = "-1" Then
                            strtblname = StrRet(1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", StrMsgId, "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            objDATxn.FuncCloseConnection(strUnqID)
                            Return StrRet
                        Else
                            StrCode = "V082"
                        End If
                    ElseIf GetData(0) = "2" Then
                        StrCode = "P003"
                    ElseIf GetData(0) = "3" Then
                        StrCode = "P009"
                    ElseIf GetData(0) = "4" Then
                        StrCode = "P010"
                    ElseIf GetData(0) = "5" Then
                        StrCode = "P007"
                    End If
                    ' Non-"1" statuses changed nothing that needs undoing, so the open transaction
                    ' is committed. The failed-insert path has already rolled back above.
                    If GetData(0) <> "1" Then objDATxn.FuncCommitTransaction(strUnqID)
                    ' The message text is read from resources in the user's language. For example,
                    ' status "3" selects P009, and its localized text is appended.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "PROCESS", objTheDll.FNReadResource(StrCode, strLang, "MSG"), "")

                Case Is = "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' The rejection is recorded first. Only when it returns "-1" is the
                    ' header/detail insert run with tag "R". Otherwise the rejection's own result
                    ' becomes the reply status.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, purpose, valuedt, DPurpose, Totrows, totalamnt, strOPRTN)
                    Else
                        StrRet = StrLclRet
                    End If
                    ' Commit and append P004 on success. Otherwise roll back and append V082, so a
                    ' failed insert also undoes the rejection.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If

            End Select
            ' Shared exit for the approval failure paths and for rejection. Element 0 keeps the
            ' status set above, and element 1 becomes the rebuilt screen.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            objDATxn.FuncCloseConnection(strUnqID)
            Return StrRet

        Catch ex As Exception
            ' Any exception rolls back the open transaction before the connection is closed and
            ' the error is rethrown.
            objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles two buttons. BTNBtnView checks the value date, runs validation, and writes the
    ''' failing rows to the file filnm. BTNBtnUpload saves the screen as a pending record, together
    ''' with a parent record when a parent menu is set.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Dim ds As DataSet
        Dim MsgXML As New DataSet
        Dim ds1 As DataSet
        Dim sttus As String
        Dim RowCount As Int32
        Dim strErrXml As String
        Dim strValue As String
        Dim strchkbo As String
        Dim valuedt As String
        Dim fs As IO.FileStream
        Dim strinfAval As String
        Dim i As Int32

        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, MsgXML, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            valuedt = ds.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' A "0" result rejects the value date. The reply then carries status "0" and a
                ' V002 message with "Value Date" substituted as its parameter.
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, valuedt)
                If StrLclRet(0) = "0" Then
                    strErrXml = objTheDll.FNReadResource("V002", strLang, "MSG")
                    strinfAval = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", strErrXml)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strinfAval, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objDATxn.FuncCloseConnection(strUnqID)
                    Return StrLclRet
                End If
                ' Receives the un-escaped screen XML. A "-1" status means validation passed, so
                ' the reply only rebuilds the screen.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Else
                    ' Recreates filnm as an empty file. Any old file is deleted, and the new one
                    ' is created and closed at once by Using, so the appends below start from a
                    ' blank file.
                    fs = Nothing
                    If IO.File.Exists(filnm) Then
                        IO.File.Delete(filnm)
                    End If
                    If Not IO.File.Exists(filnm) Then
                        fs = IO.File.Create(filnm)
                        Using fs
                        End Using
                    End If
                    ' Element 1 holds the failing rows as XML. RowCount stays 0 when no rows come
                    ' back, and then no lines are written.
                    ds1 = objTheDll.FnXMLToDS(strreturn(1), "")
                    If ds1.Tables(0).Rows.Count > 0 Then
                        RowCount = ds1.Tables(0).Rows.Count
                    End If
                    strErrXml = objTTDepr.FNReadResource("V002", strLang, "MSG")
                    ' The failing-row count fills the V002 parameter. For example, three failing
                    ' rows produce a message with "3" substituted.
                    strinfAval = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(RowCount.ToString, strErrXml)

                    If IO.File.Exists(filnm) Then
                        For i = 0 To RowCount - 1
                            ' Each failing row becomes one line. Umrn "U1" at RowNumber 5 is
                            ' written as "Umrn:U1|Row Number:5".
                            strXML = "Umrn:" + ds1.Tables(0).Rows(i)("Umrn") + "|" + "Row Number:" + ds1.Tables(0).Rows(i)("RowNumber")
                            ' The writer is opened and closed for each row, so the file is not
                            ' held open between rows.
                            Dim objWriter As IO.StreamWriter = IO.File.AppendText(filnm)
                            objWriter.WriteLine(strXML)
                            objWriter.Close()
                        Next
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strinfAval, "")
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                End If
            End If
            If ctrlname = "BTNBtnUpload" Then
                StrDispFld = ""
                ' With a parent menu set, the parent's pending record is inserted from _ParentXML
                ' only when none exists yet (status "0"). This screen's record is inserted only if
                ' that parent insert returns "-1". If the parent record already exists, only this
                ' screen's record is inserted.
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                strchkbo = "0"
                            End If
                        Else
                            strchkbo = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            strchkbo = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If Not strreturn(0) = "-1" Then
                        strchkbo = "0"
                    End If
                End If
                ' Element 0 keeps the status of the last pending-record call, and element 1 is
                ' replaced with the rebuilt screen.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
            Return strreturn
        Catch ex As Exception
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
    End Function
   
    ''' <summary>
    ''' Builds the first screen without opening a connection or reading the request header. It
    ''' defaults Valuedt to the business date found in the entity collection and returns status
    ''' "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsScr As DataSet
            Dim dsXML As New DataSet
            Dim DSAdd As New DataSet
            Dim ret(2) As String

            ' Names the DataSet DETAIL before parsing, so the rebuilt reply uses that root name.
            dsXML.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsXML, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, DSAdd, dsXML, StrErrMsg)
            dsXML.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            ret(0) = "-1"
            ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXML, StrErrMsg)
            Return ret
        Catch ex As Exception
            Throw
        End Try
    End Function
    
    ''' <summary>
    ''' Reads the next sequence value for a purpose and branch without advancing it. When the result
    ''' has no rows, Exit Try skips the Return and the function yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim StrNextVal As String
        Dim TmpDS As DataSet
        Dim ChkDS As New DataSet
        Try
            TmpDS = New DataSet
            ChkDS = New DataSet
            TmpDS = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If TmpDS.Tables(0).Rows.Count > 0 Then
                StrNextVal = TmpDS.Tables(0).Rows(0).Item("Value")
            Else
                Exit Try
            End If
            Return StrNextVal
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Copies the request header fields from row 0 of the first parsed table into the instance
    ''' fields. For example, user "AB", screen "S9" and timestamp "12 34" give strUnqID "ABS91234".
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
        Try

            Dim dsEv As DataSet
            dsEv = New DataSet

            ' DS receives the screen tables from the same parse. Callers pass their DataSet ByRef,
            ' so it comes back filled.
            objXMLMsg.FuncGetXMLString(strXML, dsEv, DS, StrErrMsg)
            strScrID = dsEv.Tables(0).Rows(0)("evScrId")
            strUsrID = dsEv.Tables(0).Rows(0)("evUsrId")
            strLang = dsEv.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = dsEv.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsEv.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = dsEv.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsEv.Tables(0).Rows(0)("evDateTime")
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")

            StrOprBrId = dsEv.Tables(0).Rows(0)("evBrId")

            ' The connection string is read from configuration on every call and used later by
            ' FuncCreateConnection.
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to SAM_tBrMst and puts ItmVal in every row. The loop
    ''' takes its row count from table 0, so SAM_tBrMst needs to be the first table.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim inti As Int32
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For inti = 0 To (DSet.Tables(0).Rows.Count - 1)
                DSet.Tables("SAM_tBrMst").Rows(inti).Item(ItmName) = ItmVal.ToString()
            Next inti

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next sequence value and then records it through SetNextValue. When the reply's
    ''' Changed flag is not "0", the value from that reply is returned instead. No table or no row
    ''' yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Dim StrNextVal As String
        Dim TmpDS As DataSet
        Dim ChkDS As New DataSet

        Try

            TmpDS = New DataSet
            ChkDS = New DataSet
            TmpDS = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If TmpDS.Tables.Count > 0 Then
                If TmpDS.Tables(0).Rows.Count > 0 Then
                    StrNextVal = TmpDS.Tables(0).Rows(0).Item("Value")
                    ChkDS = objTheDll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, StrNextVal, strPurpose, "", strBrID), "")
                    If ChkDS.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        StrNextVal = ChkDS.Tables(0).Rows(0).Item("Value")
                    End If
                    Return StrNextVal

                End If
            End If


        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function


    'This function is added for getting a list of details against the passed-in purpose. Curently configured for the purposes for BSOPR and CY

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim colnEntAttr As Microsoft.VisualBasic.Collection
        Dim colnLclVar As Microsoft.VisualBasic.Collection
        Dim strDetXml As String
        Dim dsDet As New DataSet
        colnLclVar = New Microsoft.VisualBasic.Collection
        colnEntAttr = New Microsoft.VisualBasic.Collection

        Try
            ' Parses into the class-level ds, not a local one, mainly to set strUnqID for the
            ' lookup below.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
                Case Else

            End Select

            ' The component is initialised before the list call. The list is fetched with empty
            ' attribute and local-variable collections, keyed only by strUnqID and the purpose.
            objsys.FuncInitComp()
            dsDet = objsys.FnRtnListItem(strUnqID, strPurpose, colnEntAttr, colnLclVar)

            ' The resulting DataSet is returned as an XML string rather than as a DataSet.
            strDetXml = objTheDll.FnDSToXML(dsDet)

            Return strDetXml
        Catch ex As Exception
            Throw
        Finally
            dsDet = Nothing
        End Try
    End Function
#Region "Properties"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' When this is empty, BTNBtnUpload stores only this screen's pending record.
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
    ''' Screen XML saved as the parent's pending record when the upload also creates one for the
    ''' parent menu.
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
    ''' Schema handed to every schema-aware parse call in this class.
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
#End Region

End Class
End Namespace
