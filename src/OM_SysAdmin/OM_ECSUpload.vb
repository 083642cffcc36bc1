Imports System.Data
Imports System.IO
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.BL_SysAdmin
Namespace OM_SysAdmin
Public Class OM_ECSUpload
    ''' <summary>
    ''' StrRet carries the status code in element 0 and the reply XML in element 1. The code treats
    ''' "-1" as success. Because it is a field, its contents stay between calls on the same
    ''' instance.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Holds the key that every connection, transaction and unauthorized-record call uses.
    ''' FnAssgnEvToStr builds it from the user id, screen id and event time, so it must run before
    ''' any of those calls.
    ''' </summary>
    Dim strUnqID As String
    Dim strPkid As String 'PHase2
    Dim StrMsgId As String
    Dim strDtTime As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Holds the header event values. The FuncGetXMLString overload that takes _ScrXmlSchema fills
    ''' it, and FuncSetXMLString reads it back when the reply is built.
    ''' </summary>
    Dim ColnEntVar() As Collection 'Header fld
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element. Each FuncAppendMessage call returns a new string with one
    ''' more message, and FuncSetXMLString puts that string into the reply.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As New System.Data.DataSet 'phase2
    Dim ds As New System.Data.DataSet 'phase2
    Dim dssel As New System.Data.DataSet
    Dim dsun As New System.Data.DataSet  'phase2
    Dim TxnFlag As Boolean

    Private StrBrid As String
    Dim str(2) As String
    Dim StrEffDt As String
    Dim StrMinsalary As String
    Dim StrNo_Times As String
    Dim StrTax_Per As String
    Dim strOptionType As String
    Private StrCusId As String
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
    Dim dsDesc As New System.Data.DataSet
    Dim StrCommitFld As String
    Dim dsRtn As New System.Data.DataSet
    Dim dsDes As New System.Data.DataSet
    Dim StrEdit As String
    Dim StrBrName As String
    Dim StrBrRefCode As String
    Dim StrBrManager As String
    Dim StrDesignation As String
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
#Region "Object Creation"

    ''' <summary>
    ''' Data access for the upload header and detail rows, the value-date check and the upload
    ''' validation check.
    ''' </summary>
    Dim objdal As New DAL_SysAdmin.DAL_ECSUpload

    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_SysAdmin.BL_ECSUpload
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO


#End Region
    ''' <summary>
    ''' Return array for FnCallFrmUIEvent. It is a field, so for a control name other than the two
    ''' buttons, that method returns whatever an earlier call on this instance left here.
    ''' </summary>
    Dim strreturn() As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Loads a pending record for the "U" operation tag. It reads the event fields, opens the
    ''' connection and builds strScrMVal. It then fetches the unauthorized XML by the primary key in
    ''' TBLCONTROLDEF and returns it as screen XML. For any other tag no Return runs, so the
    ''' function returns Nothing. The connection is closed in Finally on every path.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsObj1 As System.Data.DataSet
        Dim dsUnAuth As New DataSet
        Try
            ' Must come first: it sets strOPRTN, strUnqID and strConn, which the connection call
            ' and the Select below rely on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsObj1)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsObj1, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsUnAuth, dsObj1, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' The screen XML is unescaped so it stores real angle brackets. For example,
            ' "&lt;A&gt;" becomes "<A>".
            strscreenxml = objTheDll.FnDSToXML(dsObj1)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Key for the unauthorized record, built as Purpose|DPurpose. For example, Purpose
            ' "P1" and DPurpose "D1" give "P1|D1". The Approve, Reject and Upload paths build the
            ' same key, so they all reach the same pending row.
            strScrMVal = dsObj1.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsObj1.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Select Case strOPRTN
                Case "U"
                    strPkid = dsObj1.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' Element 1 of the result is XML. The first cell of its first table holds a
                    ' second XML document, which is parsed again into dsun.
                    Dim str_Temp() As String = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(str_Temp(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    ' Runs before FuncSetXMLString, which then serializes ColnEntVar with the
                    ' pending dataset.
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

    ''' <summary>
    ''' Approves ("A") or rejects ("R") a pending upload in one RepeatableRead transaction. In both
    ''' cases the header and detail are written through FnInsertHdrDetl with the current operation
    ''' tag. The reply message explains the outcome. Any exception rolls back and is rethrown, and
    ''' the connection is always closed.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim dsobj1 As System.Data.DataSet

        Dim StrMsg As String
        Dim Str_temp() As String
        Dim dsobj As New System.Data.DataSet
        Try

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj1)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj1, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsobj, dsobj1, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsobj1)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = dsobj1.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsobj1.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            ' These five SAM_tPurpose values are read as strings and passed unchanged to
            ' FnInsertHdrDetl. A null cell would fail the string conversion here, before any
            ' transaction starts.
            Dim Purpose As String = dsobj1.Tables("SAM_tPurpose").Rows(0)("Purpose")
            Dim Valuedt As String = dsobj1.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            Dim Totrows As String = dsobj1.Tables("SAM_tPurpose").Rows(0)("Totrows")
            Dim Totamt As String = dsobj1.Tables("SAM_tPurpose").Rows(0)("Totamt")
            Dim DPurpose As String = dsobj1.Tables("SAM_tPurpose").Rows(0)("DPurpose")


            Select Case strOPRTN
                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    ' Only the code "1" goes on to write the data.
                    Str_temp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If Str_temp(0) = "1" Then
                        ' On "-1" the pending row is deleted and the insert and delete are
                        ' committed together. Any other result rolls the whole transaction back.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, Valuedt, DPurpose, Totrows, Totamt, strOPRTN)
                        If StrRet(0) = ("-1") Then
                            Str_temp = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        ' Success returns at once. The P023 message text has the value from
                        ' StrRet(1) filled in.
                        If StrRet(0) = ("-1") Then
                            StrMsg = StrRet(1)
                            Dim PrmStr As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsg, objTheDll.FNReadResource("P023", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", PrmStr, "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj1, StrErrMsg)
                            Return StrRet
                        Else
                            ' A failed insert gets V082, which is appended below and returned
                            ' through the shared ending.
                            StrMsg = "V082"
                        End If
                    Else
                        ' The approval call did not return "1", so no data was written. The
                        ' transaction is committed, and the codes 2, 3, 4 and 5 are mapped to the
                        ' messages P003, P009, P010 and P007.
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        If Str_temp(0) = "2" Then
                            StrMsg = "P003"
                        ElseIf Str_temp(0) = "3" Then
                            StrMsg = "P009"
                        ElseIf Str_temp(0) = "4" Then
                            StrMsg = "P010"
                        ElseIf Str_temp(0) = "5" Then
                            StrMsg = "P007"
                        End If
                    End If

                    ' StrMsg is used both as the message code and as the resource key, so the text
                    ' matches the code.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsg, "PROCESS", objTheDll.FNReadResource(StrMsg, strLang, "MSG"), "")

                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    ' The pending row is rejected first. Only a "-1" from that call leads to
                    ' writing the data with tag "R". Otherwise its code is copied into StrRet so
                    ' the check below rolls back.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, Valuedt, DPurpose, Totrows, Totamt, strOPRTN)
                    Else
                        StrRet(0) = StrLclRet(0)
                    End If
                    ' If both steps returned "-1", the work is committed and P004 is reported.
                    ' Otherwise it is rolled back and V082 is reported.
                    If StrRet(0) = ("-1") Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If

            End Select
            ' For a tag other than A or R, StrRet keeps its earlier contents and only element 1 is
            ' replaced.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj1, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Any failure after the transaction began is undone here before the exception is
            ' passed on.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles the View and Upload buttons. View checks the value date and runs the upload
    ''' validation. Failing rows are written to filnm, and a summary message is added. Upload saves
    ''' the screen XML, and the parent screen's XML when needed, as pending records for approval.
    ''' The connection opened here is closed in Finally.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Dim strNarra As String
        Dim dsobjpg As System.Data.DataSet
        Dim dsobj As New System.Data.DataSet
        Dim strcompdesc As String
        Dim Validvaluedt As String
        Dim s1 As FileStream
        Dim temp As String
        Dim s As String
        Dim strbalcosrs As String
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobjpg)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobjpg, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dsobj, dsobjpg, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsobjpg)
            ' The value date is read as a string and passed to the date check as is.
            Validvaluedt = dsobjpg.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strScrMVal = dsobjpg.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsobjpg.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, Validvaluedt)
                ' "0" from the date check means it was rejected. The V002 message gets "Value
                ' Date" as its parameter, and the method returns before validation runs.
                If StrLclRet(0) = "0" Then
                    strcompdesc = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strcompdesc, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjpg, StrErrMsg)
                    Return StrLclRet
                End If
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                ' "-1" means validation passed and only the reply XML is rebuilt. Any other code
                ' means strreturn(1) holds the failing rows as XML.
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjpg, StrErrMsg)
                Else
                    s1 = Nothing
                    ' Deleting and then creating the file leaves filnm empty. The Using block
                    ' closes the handle from File.Create so that AppendText below can open the
                    ' file.
                    If File.Exists(filnm) Then
                        File.Delete(filnm)
                    End If
                    If Not File.Exists(filnm) Then
                        s1 = File.Create(filnm)
                        Using s1
                        End Using
                    End If

                    Dim dsobj2 As DataSet
                    dsobj2 = objTheDll.FnXMLToDS(strreturn(1), "")
                    Dim rowcount As Integer
                    ' rowcount stays 0 when there are no rows, so the loop below is skipped and
                    ' only "Not able to Upload" is reported.
                    If dsobj2.Tables(0).Rows.Count > 0 Then
                        rowcount = dsobj2.Tables(0).Rows.Count
                    End If

                    strcompdesc = "Not able to Upload"
                    If File.Exists(filnm) Then
                        For i = 0 To rowcount - 1
                            ' Each row adds one entry. For example, Consumercode "C1" and
                            ' RowNumber "4" give "Consumer Code:C1|Row Number:4". Visual Basic
                            ' does not treat "\n" as an escape, so those two characters go into
                            ' the message text as written.
                            strcompdesc = strcompdesc + "\n" + "Consumer Code:" + dsobj2.Tables(0).Rows(i)("Consumercode") + "|" + "Row Number:" + dsobj2.Tables(0).Rows(i)("RowNumber")
                            strNarra = "Consumer Code:" + dsobj2.Tables(0).Rows(i)("Consumercode") + "|" + "Row Number:" + dsobj2.Tables(0).Rows(i)("RowNumber")
                            ' The file is opened for append once per row and closed at the end of
                            ' each pass. The file ends up with one line per row.
                            Dim s2 As StreamWriter = File.AppendText(filnm)
                            s2.WriteLine(strNarra)
                            ' A Consumercode of "0" adds a separate Pending message and sets
                            ' StrLclRet(0) to "-2".
                            If dsobj2.Tables(0).Rows(i)("Consumercode") = "0" Then
                                temp = "Upload Transaction is not approved"
                                s = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(temp, objTheDll.FNReadResource("V002", strLang, "MSG"))
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Pending", s, "")
                                StrLclRet(0) = "-2"
                            End If
                            s2.Close()
                        Next
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strcompdesc, "")
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjpg, StrErrMsg)
                End If

            End If
            ' The Upload button stores the screen as a pending record. StrDispFld is cleared
            ' first, so the display field stored is empty.
            If ctrlname = "BTNBtnUpload" Then
                StrDispFld = ""
                ' If a parent menu is set, the parent's XML must be pending as well. When the
                ' fetch for the parent returns "0", the parent record is inserted with _ParentXML,
                ' and only if that returns "-1" is this screen's record inserted.
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                strbalcosrs = "0"
                            End If
                        Else
                            strbalcosrs = "0"
                        End If
                    Else
                        ' The fetch returned something other than "0", so only this screen's
                        ' record is inserted and the parent is left as it is.
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            strbalcosrs = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If strreturn(0) <> "-1" Then
                        strbalcosrs = "0"
                    End If
                End If
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobjpg, StrErrMsg)
            End If
            Return strreturn
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function
    ''' <summary>
    ''' Prepares a new screen. The event XML is parsed into the DETAIL dataset and Valuedt is set to
    ''' the business date. The reply is returned with code "-1". No connection is opened here.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsobj1 As New System.Data.DataSet
            Dim ds1 As New System.Data.DataSet
            Dim ds3 As New System.Data.DataSet
            Dim retarr(2) As String
            dsobj1.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsobj1, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, ds1, dsobj1, StrErrMsg)
            ' EVBUSNSDT is read from the header values that the call above filled in, so the order
            ' of these two calls matters.
            dsobj1.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            retarr(0) = "-1"
            retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj1, StrErrMsg)
            Return retarr
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the Value column of the first row for the next sequence value of strPurpose in
    ''' branch strBrID. If there are no rows, no Return runs and the result is Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsnum As New System.Data.DataSet
            Dim dsnumrev As New System.Data.DataSet
            With objSeqGen
                dsnum = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsnum.Tables(0).Rows.Count > 0 Then
                    Dim value As String = dsnum.Tables(0).Rows(0)("Value")
                    Return value
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the event fields from the first table of the event XML into the class fields. It must
    ''' run before any other step because the connection key, operation tag, language and branch are
    ''' all taken from here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As System.Data.DataSet)

        Try
            Dim dsobj As New System.Data.DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsobj, DS, StrErrMsg)
            strScrID = dsobj.Tables(0).Rows(0)("evScrId")
            strUsrID = dsobj.Tables(0).Rows(0)("evUsrId")
            strLang = dsobj.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = dsobj.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsobj.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = dsobj.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsobj.Tables(0).Rows(0)("evDateTime")
            ' Spaces are removed from the key. For example, user "U1", screen "S2" and time "T 9"
            ' give "U1S2T9".
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsobj.Tables(0).Rows(0)("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to SAM_tBrMst and writes ItmVal into each row. Adding a
    ''' name that already exists makes DataColumnCollection.Add throw, and the exception is
    ''' rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intLn As Integer
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For intLn = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(intLn).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value and then sends it back through SetNextValue. If the reply's
    ''' Changed column is not "0", the value from the reply replaces it. If there are no tables or
    ''' no rows, the result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsnum As New System.Data.DataSet
            Dim dsnumrev As New System.Data.DataSet
            With objSeqGen
                dsnum = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsnum.Tables().Count > 0 Then
                    If dsnum.Tables(0).Rows.Count > 0 Then
                        Dim value As String = dsnum.Tables(0).Rows(0)("Value")
                        dsnumrev = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, value, strPurpose, "", strBrID), "")
                        If dsnumrev.Tables(0).Rows(0)("Changed") <> "0" Then
                            value = dsnumrev.Tables(0).Rows(0)("Value")
                        End If
                        Return value
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Loads the event fields and header values, then asks the shared system component for the list
    ''' items of strPurpose and returns them as XML. The two collections are passed in empty.
    ''' </summary>
    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim lstitem As New Collection
        Dim lstinst As New Collection
        Dim strretxml As String
        Dim dsRtnListVal As New System.Data.DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' Neither case has any statements, so every purpose goes to the same call below.
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select
            objsys.FuncInitComp()


            ' strUnqID comes from FnAssgnEvToStr above. No connection is opened in this method.
            dsRtnListVal = objsys.FnRtnListItem(strUnqID, strPurpose, lstinst, lstitem)
            strretxml = objTheDll.FnDSToXML(dsRtnListVal)
            Return strretxml
        Catch ex As Exception
            Throw
        Finally
            dsRtnListVal = Nothing
        End Try
    End Function

    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by the Upload path in FnCallFrmUIEvent. An empty value skips the parent pending record.
    ''' </summary>
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as the parent's pending XML when the parent has no pending record yet.
    ''' </summary>
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed as the schema to every FuncGetXMLString call that fills ColnEntVar.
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
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
End Namespace
