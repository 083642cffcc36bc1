Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTEventLog
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTLanguage
Imports WELNONOFRW.FRW.TTLogger
Imports WELNONOFRW.FRW.TTModuleTagging
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_SysAdmin
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_SysAdmin
Imports WELNONO.WELNONOGEN
Imports System.Data.SqlClient
Imports System.IO

Namespace OM_SysAdmin
''' <summary>
''' Screen handler whose public methods parse a request XML, open a connection keyed by strUnqID,
''' call objdal and objuna, and return a string array where index 0 is a status code and index 1 is
''' the screen XML with messages. The request details (user, operation tag, menu, branch, timestamp)
''' live in instance fields that FnAssgnEvToStr fills, so calls on the same instance must not
''' overlap, and FnAssgnEvToStr must run before a connection is opened.
''' </summary>
Public Class OM_LSWant
    ''' <summary>
    ''' Dim X(2) gives indices 0 to 2. Only 0 (status, "-1" meaning success) and 1 (XML payload) are
    ''' read.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID As String
    Dim StringXml, strScrMVal As String
    Dim strTblName, strConn, strUnqID, strPkid As String
    Dim StrMsgId, strDtTime, strscreenxml As String
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Message accumulator: every FuncAppendMessage result is assigned back here, and
    ''' FuncSetXMLString embeds it in the returned screen XML.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' dsobj and dsun hold the two unwrapping stages of a pending record in FnFetchFrmDB.
    ''' </summary>
    Dim dsobj, ds, dssel, dsun As New DataSet
    Dim TxnFlag As Boolean
    Dim StrBrid, StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per, strOptionType As String
    Dim str(2), StrCusId As String
    Dim strLang As String
    Dim strbusnsdt As String
    ''' <summary>
    ''' The three parent fields are set through the properties below and read only by the upload
    ''' branch of FnCallFrmUIEvent.
    ''' </summary>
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
    Dim dsRtn, dsDes As New DataSet
    Dim StrEdit, StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String
    Dim objBSyGen As New clsWELNONOGEN
    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_SysAdmin.DAL_LSWant
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_SysAdmin.BL_LSWant
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    Dim objTTDepr As New StrManip

#Region "Functions for Form Interactions"
    ''' <summary>
    ''' For operation tag "U", loads the pending record identified by HDU_PK_ID and returns it as
    ''' screen XML with status "-1". For any other tag the Select does nothing and the function
    ''' returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, _
                                Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsScrData, dsBrData As New DataSet
            ' Must run first: it sets strOPRTN, strUnqID and strConn, which the connection and the
            ' Select below depend on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsScrData)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsBrData, dsScrData, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrData)
            ' Turns escaped markup back into tags, so "&lt;A&gt;" becomes "<A>".
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Key built as Purpose & "|" & DPurpose; Purpose "X" with DPurpose "Y" gives "X|Y".
            strScrMVal = (dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") & "|" & dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose"))
            Select Case strOPRTN
                Case "U"
                    strPkid = dsScrData.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim StrRetVal() As String
                    StrRetVal = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(StrRetVal(1), "")
                    ' The first cell of the first table is itself an XML string, so it is parsed a
                    ' second time to get the record's dataset.
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    Return StrRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Runs on normal return, early return and rethrow alike, so the connection opened
            ' above is always released.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles approve ("A") and reject ("R") of a pending record inside a RepeatableRead
    ''' transaction, writing header/detail rows through FnInsertHdrDetl. A successful approve
    ''' returns early with message P023. Every other outcome falls through to the shared tail, which
    ''' attaches the messages to the screen XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrRetUnAuth() As String
            Dim dsScrData, dsBrData As New DataSet
            Dim strpurpose, strvaluedt, strTotRows, strdpurpose, strodate, strRetMsgId, StrXML As String
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsScrData)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsBrData, dsScrData, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrData)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = (dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") & "|" & dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose"))
            ' These reads require table SAM_tPurpose to have at least one row with these columns;
            ' otherwise an exception is thrown and the handler below rolls back.
            strpurpose = dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose")
            strvaluedt = dsScrData.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strTotRows = dsScrData.Tables("SAM_tPurpose").Rows(0)("Totrows")
            strdpurpose = dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Dim row As DataRow
            Select Case strOPRTN
                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    StrRetUnAuth = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    ' Code "1" from FnApprove is the only case that writes data. Codes 2 to 5 only
                    ' choose a message ID.
                    If StrRetUnAuth(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strpurpose, strvaluedt, strdpurpose, strTotRows, strodate, strOPRTN)
                        If StrRet(0) = "-1" Then
                            Dim strdelUnathRet() As String
                            ' The pending record is deleted inside the same transaction, so the
                            ' commit covers both the insert and the removal.
                            strdelUnathRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        ' Checked again after the transaction has been settled. Success returns
                        ' here and skips the shared tail at the end.
                        If StrRet(0) = "-1" Then
                            strRetMsgId = StrRet(1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Apporved", "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                            Return StrRet
                        Else
                            ' V082 is appended by the common message line below, after the
                            ' rollback above.
                            StrMsgId = "V082"
                        End If
                    ElseIf StrRetUnAuth(0) = "2" Then
                        StrMsgId = "P003"
                    ElseIf StrRetUnAuth(0) = "3" Then
                        StrMsgId = "P009"
                    ElseIf StrRetUnAuth(0) = "4" Then
                        StrMsgId = "P010"
                    ElseIf StrRetUnAuth(0) = "5" Then
                        StrMsgId = "P007"
                    End If
                    ' Codes other than "1" still have an open transaction from the begin above, so
                    ' it is committed here. Code "1" has already been committed or rolled back.
                    If StrRetUnAuth(0) <> "1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' Message text comes from FNReadResource in the user's language, keyed by the
                    ' chosen ID.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objTheDll.FNReadResource(StrMsgId, strLang, "MSG"), "")
                ' The rejection and the header/detail insert share one transaction. Both are
                ' committed only when the insert returns "-1".
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strpurpose, strvaluedt, strdpurpose, strTotRows, strodate, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If
            End Select
            ' Shared tail for failed approvals and for rejections: index 1 becomes the screen XML
            ' with the accumulated messages, and index 0 keeps its last value.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Any exception undoes the open transaction. The connection is still closed in
            ' Finally.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Dispatches on ctrlname. "BTNBtnView" validates the value date and the uploaded rows and
    ''' writes failing rows to file filnm. "BTNBtnUpload" queues the screen (and, when a parent menu
    ''' is set, the parent XML) as pending records. For any other control name the strreturn field
    ''' is returned as it stands.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, _
                                ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dsScrData, dsBrData As New DataSet
            Dim strPurpose As String
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsScrData)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dsBrData, dsScrData, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrData)
            ' Despite its name, strPurpose holds the Valuedt column, which is what
            ' FnBRS_schkValueDate receives.
            strPurpose = dsScrData.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
            strScrMVal = (dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") & "|" & dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose"))
            If ctrlname = "BTNBtnView" Then

                ' Only this branch unescapes. The upload branch stores strscreenxml exactly as
                ' FnDSToXML produced it.
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, strPurpose)
                ' Status "0" means the value date failed the check. The method returns at once
                ' with status "0" and message V002 naming "Value Date".
                If StrLclRet(0) = "0" Then
                    Dim Param As String = clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", Param, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                    Return StrLclRet
                End If
                Dim selcnt As New DataSet
                Dim filpath As FileStream = Nothing
                Dim i As Integer

                ' Status "-1" needs no report. Any other status is treated as meaning strreturn(1)
                ' lists failing rows with Acctid and RowNumber columns.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                Else
                    ' Deleting and then recreating the file means each run starts from an empty
                    ' file. The Using block disposes the stream so AppendText can open the file
                    ' afterwards.
                    If File.Exists(filnm) Then
                        File.Delete(filnm)
                    End If
                    If Not File.Exists(filnm) Then
                        filpath = File.Create(filnm)
                        Using (filpath)

                        End Using
                    End If
                    selcnt = objTheDll.FnXMLToDS(strreturn(1), "")
                    Dim selrowcnt As Integer
                    ' With no rows, selrowcnt stays at its default of 0, the loop is skipped and
                    ' the file stays empty.
                    If selcnt.Tables(0).Rows.Count > 0 Then
                        selrowcnt = selcnt.Tables(0).Rows.Count
                    End If
                    ' Param starts from the row count. Each row then adds the literal two
                    ' characters "\n" (VB strings have no escapes) plus "Acctid:a|Row Number:n".
                    ' Two rows give the count followed by two such segments.
                    Dim Param As String = clsXMLMessage.FnAssgnMsgParam(selrowcnt.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    If File.Exists(filnm) Then
                        For i = 0 To selrowcnt - 1
                            Param = Param & "\n" & "Acctid:" & selcnt.Tables(0).Rows(i).Item("Acctid") & "|" & "Row Number:" & selcnt.Tables(0).Rows(i).Item("RowNumber")
                            Dim content As String
                            content = "Acctid:" & selcnt.Tables(0).Rows(i).Item("Acctid") & "|" & "Row Number:" & selcnt.Tables(0).Rows(i).Item("RowNumber")
                            Dim filewriter As System.IO.StreamWriter
                            ' Each iteration opens, appends one line and closes, so the file ends
                            ' with one line per failing row.
                            filewriter = System.IO.File.AppendText(filnm)
                            filewriter.WriteLine(content)
                            filewriter.Close()
                        Next

                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", Param, "")

                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                End If


            End If
            If ctrlname = "BTNBtnUpload" Then

                ' The display field is sent empty to every FnInsertUnAuth call below.
                StrDispFld = ""
                ' With a parent menu, the parent is queued first (with _ParentXML) only if
                ' FnFetchFrmUnAuth reports "0", and the child is queued only if that insert
                ' returns "-1". If the parent is already pending, only the child is queued.
                ' Without a parent menu, only the child is queued. StrMsgId becomes "0" when an
                ' insert does not return "-1".
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, _
                                             strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                StrMsgId = "0"
                            End If
                        Else
                            StrMsgId = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            StrMsgId = "0"
                        End If
                    End If

                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If Not strreturn(0) = "-1" Then
                        StrMsgId = "0"
                    End If
                End If
                ' Index 0 keeps the status of the last objuna call made above.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
            End If
            Return strreturn
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    Public Function FnDeleteFrmDB(ByVal strXML As String, _
                               Optional ByVal AllowOverride As Boolean = False)

    End Function
    ''' <summary>
    ''' Prepares the initial screen: it parses the XML without FnAssgnEvToStr and opens no
    ''' connection, then defaults Valuedt to the EVBUSNSDT value found in ColnEntVar. It always
    ''' returns status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, _
                   Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsScrData, dsBrData, dsMinChk As New DataSet
            Dim strChkRet() As String = New String(2) {}
            ' Set before filling, so the dataset carries the name "DETAIL" rather than the default
            ' name.
            dsScrData.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsBrData, dsScrData, StrErrMsg)
            dsScrData.Tables("SAM_tPurpose").Rows(0).Item("Valuedt") = objTheDll.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            strChkRet(0) = "-1"
            strChkRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
            Return strChkRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch without storing it. If the result
    ''' has no rows, the function returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim StrSeq, StrXml As String
            Dim dsSeqGen, DSXML As New DataSet
            StrXml = objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID)
            dsSeqGen = objTheDll.FnXMLToDS(StrXml, "")
            If dsSeqGen.Tables(0).Rows.Count > 0 Then
                StrSeq = dsSeqGen.Tables(0).Rows(0).Item("Value")
                Return StrSeq
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Copies the event header fields from the first row of the first parsed table into the
    ''' instance fields. strUnqID is user, screen and timestamp concatenated with spaces removed, so
    ''' "U1", "S1" and "a b" give "U1S1ab". A missing column throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim DSXML As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, DSXML, DS, StrErrMsg)
            strScrID = DSXML.Tables(0).Rows(0).Item("evScrId")
            strUsrID = DSXML.Tables(0).Rows(0).Item("evUsrId")
            strLang = DSXML.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = DSXML.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = DSXML.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = DSXML.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = DSXML.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = DSXML.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to SAM_tBrMst and writes ItmVal into each row. If the
    ''' column already exists, Columns.Add throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches the next sequence value and stores it with SetNextValue. When the store reports
    ''' Changed other than "0", the value it returns replaces the fetched one. Returns Nothing when
    ''' the fetch yields no table or no rows.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim StrSeq, StrXml As String
            Dim dsSeqGen, DSXML As New DataSet
            StrXml = objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID)
            dsSeqGen = objTheDll.FnXMLToDS(StrXml, "")
            If dsSeqGen.Tables.Count > 0 Then
                If dsSeqGen.Tables(0).Rows.Count > 0 Then
                    StrSeq = dsSeqGen.Tables(0).Rows(0).Item("Value")
                    DSXML = objTheDll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, StrSeq, strPurpose, "", strBrID), "")
                    If DSXML.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        StrSeq = DSXML.Tables(0).Rows(0).Item("Value")
                    End If
                    Return StrSeq
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns list data for the purpose as XML. The request is parsed into the shared ds field,
    ''' and the display collections are passed empty because neither Case adds to them.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim arlList, arlDsply As New Collection
        Dim strListData As String
        Dim dsMain As New DataSet
        Try
            Try
                FnAssgnEvToStr(strxml, ColnEntVar, Me.ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, Me.ds, StrErrMsg, _ScrXmlSchema)
                Select Case strPurpose
                    Case "BSOPR"

                    Case "CY"
                End Select
                ' FuncInitComp runs before each FnRtnListItem call on objsys.
                objsys.FuncInitComp()
                dsMain = objsys.FnRtnListItem(strUnqID, strPurpose, arlList, arlDsply)
                strListData = objTheDll.FnDSToXML(dsMain)
                strListData = strListData
            Catch ex As Exception
                Throw
            End Try
        Finally
            ' Cleared only after strListData has been produced from it, so the returned string is
            ' unaffected.
            dsMain = Nothing
        End Try
        Return strListData
    End Function
#End Region
#Region "Properties Declaration"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes the upload branch queue the parent record before the screen's own
    ''' record.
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
    ''' XML stored as the parent's pending record during upload.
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
    ''' Schema passed to FuncGetXMLString when each request is parsed.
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

    ''' <summary>
    ''' Relies on strUnqID and strConn from the most recent FnAssgnEvToStr call on this instance.
    ''' Returns only the status element, and the result also overwrites the StrRet field.
    ''' </summary>
    Public Function FnValidationFilepath(ByVal filepath As String, ByVal BrId As String)


        objDATxn.FuncCreateConnection(strUnqID, strConn)
        StrRet = objdal.FnFilepathValidation(strUnqID, filepath, BrId)
        objDATxn.FuncCloseConnection(strUnqID)

        Return StrRet(0)
    End Function


End Class

End Namespace
