Imports WELNONOFRW.FRW
Imports System.IO

Namespace OM_SysAdmin
''' <summary>
''' Screen handler for an upload screen. Request XML is turned into DataSets, and the work is routed
''' by operation tag or control name to objuna for pending (unauthorized) records and to objdal for
''' validation and inserts. FnFetchFrmDB, FnSetToDB, FnCallFrmUIEvent and FnRtnListItem start by
''' calling FnAssgnEvToStr, which fills the shared fields (strUnqID, strConn, strOPRTN, user, menu
''' and branch ids) that the rest of each call and FnValidationFilepath read.
''' </summary>
Public Class OM_FAUpload
    ''' <summary>
    ''' StrRet and the other result arrays follow one convention: element 0 holds a status string
    ''' ("-1" is treated as success below) and element 1 holds the response XML.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2), strXML, strScrID, strUsrID, strOPRTN, strMnuID, StringXml As String
    Private strScrMVal, strTblName As String
    Private strConn, strUnqID, strPkid, StrMsgId, strDtTime As String
    ''' <summary>
    ''' Filled by FuncGetXMLString using _ScrXmlSchema. It is then passed to FnReturnRecStatusEnt
    ''' and FuncSetXMLString, and FnInitPage reads the EVBUSNSDT entry from it.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Message envelope that FuncAppendMessage extends and FuncSetXMLString embeds in the response.
    ''' Being a field, its content persists for the lifetime of the instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen DataSet serialized as XML. It is sent to FnValidationchk and stored as the pending
    ''' record's XML by FnInsertUnAuth.
    ''' </summary>
    Dim strscreenxml As String
    Private dsobj, ds, dssel, dsun As New DataSet
    Dim TxnFlag As Boolean
    Private StrBrid As String
    Dim str(2), StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per, strOptionType As String
    Private StrCusId As String
    Private strLang As String
    Private strbusnsdt As String
    ''' <summary>
    ''' When this is non-empty, the upload button also registers a pending record under this parent
    ''' menu id.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' XML stored as the parent's pending record when the upload button creates one for
    ''' _ParentMnuId.
    ''' </summary>
    Private _ParentXML As String
    Private StrOprBrId As String
    ''' <summary>
    ''' Cleared before each upload and passed to FnInsertUnAuth as the display field.
    ''' </summary>
    Private StrDispFld As String

    Dim dsStat As New DataSet
    Dim StrRetLcl(2), Ret(2) As String
    Private dsDesc As New DataSet

    Dim StrCommitFld As String

    Dim dsRtn, dsDes As New DataSet
    Dim StrEdit As String
    Private StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String

    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_FAUpload
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_SysAdmin.BL_FAUpload
    Dim objadd As New DAL_Address
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Returns the stored pending data for operation "U". The key comes from HDU_PK_ID, and the
    ''' result is status "-1" plus XML built from the stored screen data. For any other tag no
    ''' Return runs, so the function returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim objInpXml, dsScrData As New DataSet
        Dim numAuthCount As Integer
        Dim objEnv As TTEnvolope.Envolope
        Dim ds As DataSet
        Dim eofFlag, StrDisp, strRtnXML As String
        Dim arrlst As ArrayList
        Dim Lcy As Array
        Try
            ' Must run first: it sets strUnqID, strConn and strOPRTN, which the connection call
            ' and the Select below depend on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsScrData)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, objInpXml, dsScrData, StrErrMsg)
            ' The connection is registered under strUnqID, and each later data call passes the
            ' same key. The Finally closes it even when an exception is rethrown.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrData)
            ' FnDSToXML escapes angle brackets inside values. Replacing the entities turns nested
            ' XML held in columns back into real markup.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Composite record key: Purpose and DPurpose joined by "|". For example, Purpose "AB"
            ' and DPurpose "C1" give "AB|C1". The request must carry SAM_tPurpose with at least
            ' one row.
            strScrMVal = dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case "U"
                    strPkid = dsScrData.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strreturn = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' Element 1 of FnGETUnAuth is XML. The first cell of its first table holds the
                    ' stored screen XML, which is parsed a second time into dsun.
                    dsobj = objTheDll.FnXMLToDS(strreturn(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    ' Puts the record status into ColnEntVar before it is serialized into the
                    ' response.
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    ' The response is built from the stored data in dsun, not from the incoming
                    ' screen data.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    Return StrRet
                Case Else
            End Select
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Approves ("A") or rejects ("R") a pending upload. The Purpose, Valuedt, Totrows, Totamt and
    ''' DPurpose header values go to FnInsertHdrDetl together with the operation tag. Each branch
    ''' opens a transaction and must end it with a commit or a rollback.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim objInpXml, dsScrData As New DataSet
        Dim numAuthCount, strTxnMsgId As String
        Dim objEnv As TTEnvolope.Envolope
        Dim ds As DataSet
        Dim StrDisp, StrTblCd As String
        Dim arrlst As ArrayList
        Dim Lcy As Array
        Dim adddet, addDNO, addno, strTransList, RetArr() As String
        Dim str, dnstDtCol, strValueDate, strTotamt, strTotrows, strValue As String
        Dim retarry() As String
        Dim strTotalNum As Integer
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsScrData)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, objInpXml, dsScrData, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrData)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            str = dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose")
            dnstDtCol = dsScrData.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strTotrows = dsScrData.Tables("SAM_tPurpose").Rows(0)("Totrows")
            strTotamt = dsScrData.Tables("SAM_tPurpose").Rows(0)("Totamt")
            strValue = dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    ' FnApprove result codes: "1" lets the insert proceed, and "2" to "5" each
                    ' select a message id. For example, "3" sets P009, commits the empty
                    ' transaction and appends that message. Any other value leaves StrMsgId as the
                    ' field already held it.
                    retarry = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If retarry(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, str, dnstDtCol, strValue, strTotrows, strTotamt, strOPRTN)
                        ' On success the pending record is deleted inside the same transaction
                        ' before commit, so the inserted data and the removal of the pending entry
                        ' persist together. A rollback undoes both.
                        If StrRet(0) = "-1" Then
                            RetArr = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        If StrRet(0) = "-1" Then
                            ' On success, element 1 from FnInsertHdrDetl is kept in StrTblCd
                            ' before it is overwritten with the response XML.
                            StrTblCd = StrRet(1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Approved", "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                            Return StrRet
                        Else
                            ' The rollback has already happened here; this id is appended by the
                            ' message step below, and no commit follows because retarry(0) is "1".
                            StrMsgId = "V082"
                        End If
                    ElseIf retarry(0) = "2" Then
                        StrMsgId = "P003"
                    ElseIf retarry(0) = "3" Then
                        StrMsgId = "P009"
                    ElseIf retarry(0) = "4" Then
                        StrMsgId = "P010"
                    ElseIf retarry(0) = "5" Then
                        StrMsgId = "P007"
                    End If
                    ' When approval was refused nothing was written, and the transaction opened
                    ' above is committed rather than left open.
                    If retarry(0) <> "1" Then objDATxn.FuncCommitTransaction(strUnqID)
                    ' The message text is read from the resources by id in the user's language
                    ' (strLang).
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objTheDll.FNReadResource(StrMsgId, strLang, "MSG"))
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    ' The header/detail insert runs only when FnReject returns "-1". Otherwise
                    ' FnReject's own result becomes StrRet, so the rollback branch below runs.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, str, dnstDtCol, strValue, strTotrows, strTotamt, strOPRTN)
                    Else
                        StrRet = StrLclRet
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"))
                    End If
            End Select
            ' Element 0 keeps the status set above, and element 1 is replaced with the response
            ' XML.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Any exception rolls back the open transaction and is rethrown; the Finally still
            ' closes the connection.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    '-------------------------------------------------------------------
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Dim objInpXml, dsScrData As New DataSet
        Dim objsal As Array
        Dim j, NoOfLvs, StrDt As String
        Dim dsDSHDR_LVROW, dsPaid As DataSet
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsScrData)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, objInpXml, dsScrData, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScrData)
            StrDt = dsScrData.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strScrMVal = dsScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Dim strmsg As String
            Dim file As FileStream = Nothing
            Dim objEnv As TTEnvolope.Envolope
            Dim dsData As DataSet
            Dim count As Integer
            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' A status of "0" rejects the value date. The V002 text is filled with the label
                ' "Value Date", and the method returns at once with status "0".
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, StrDt)
                If StrLclRet(0) = "0" Then
                    strmsg = objXMLMsg.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strmsg)
                    StrLclRet(0) = CStr("0")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                    Return StrLclRet
                Else

                End If
                ' Receives the unescaped screen XML. "-1" means the check passed, so no file is
                ' written and only the response XML is set.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                Else
                    ' The file is deleted and recreated empty, so it holds only the rows from this
                    ' run. The Using block disposes the create handle so that AppendText can
                    ' reopen the file.
                    If (System.IO.File.Exists(filnm)) Then
                        System.IO.File.Delete(filnm)
                    End If
                    If (Not System.IO.File.Exists(filnm)) Then
                        file = System.IO.File.Create(filnm)
                        Using file

                        End Using
                    End If
                    objsal = strreturn
                    dsData = objTheDll.FnXMLToDS(strreturn(1), "")
                    ' count stays 0 when no rows come back.
                    If dsData.Tables(0).Rows.Count > 0 Then
                        Dim cs As Integer = dsData.Tables(0).Rows.Count
                        count = cs
                    End If
                    ' The row count becomes the parameter of the V002 message. For example, 3
                    ' failing rows give the parameter "3" and three lines in the file.
                    strmsg = objXMLMsg.FnAssgnMsgParam(count.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    If System.IO.File.Exists(filnm) Then

                        For i As Integer = 0 To count - 1 Step 1
                            ' Line format is AssetId then Row Number, separated by "|". For
                            ' example, asset "A7" at row 12 becomes "AssetId:A7|Row Number:12".
                            strXML = "AssetId:" + dsData.Tables(0).Rows(i)("AssetId") + "|" + "Row Number:" + dsData.Tables(0).Rows(i)("RowNumber")
                            ' A writer is opened and closed for each row, so every line is
                            ' appended and flushed before the next one.
                            Dim objWriter As System.IO.StreamWriter = System.IO.File.AppendText(filnm)
                            objWriter.WriteLine(strXML)
                            objWriter.Close()
                        Next
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strmsg)
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
                End If
            End If
            ' With a parent menu set, FnFetchFrmUnAuth checks for the parent's pending record. "0"
            ' means none exists, so the parent record (_ParentXML) is inserted first and the
            ' screen's own record only if that succeeds. When the parent record already exists,
            ' only the screen's record is inserted.
            If ctrlname = "BTNBtnUpload" Then
                StrDispFld = ""
                If Not (_ParentMnuId = "") Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                count = "0"
                            End If
                        Else
                            count = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            count = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If strreturn(0) <> "-1" Then
                        count = "0"
                    End If
                End If
                ' Element 0 keeps the status of the last FnInsertUnAuth call, and element 1
                ' becomes the response XML.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
            End If
            Return strreturn
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    'CallUIEVnts Function

    '-------------------------------------------------------------------

    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function
    'DeleteFrmDB Function

    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' ----------------------------------------------------
        ' Comments : Init page is the best place to set the value for the control on inital load
        '            You can start writing your code here to retrive data pass it to presenation layer
        '            If you want to set value on some specific events you can write your code in procedure part
        ' ----------------------------------------------------
        Try
            ' Builds the initial screen without calling FnAssgnEvToStr or opening a connection,
            ' and returns status "-1" with the screen XML.
            Dim dsScrData, dsScrMtnHstry, dsScrLvl, dsScrRcrdHstry As New DataSet
            Dim strretarray(2) As String
            ' The DataSet name is set before filling, so the serialized response uses DETAIL as
            ' its root.
            dsScrData.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsScrLvl, dsScrData, StrErrMsg)
            ' The value date starts as the business date held under EVBUSNSDT in ColnEntVar.
            ' SAM_tPurpose must already have a row.
            dsScrData.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            strretarray(0) = "-1"
            strretarray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScrData, StrErrMsg)
            Return strretarray
        Catch ex As Exception
            Throw
        End Try
    End Function


    '-------------------------------------------------------------------
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Returns the "Value" column of the first row from objSeqGen.GetNextValue for the purpose
        ' and branch. Unlike FnSetAutoNum it never calls SetNextValue. With no rows it returns
        ' Nothing.
        Dim dsAutoNum, ds As DataSet
        Try
            dsAutoNum = New DataSet
            ds = New DataSet
            With objSeqGen
                dsAutoNum = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsAutoNum.Tables(0).Rows.Count > 0 Then
                    Dim strChqId As String
                    strChqId = dsAutoNum.Tables(0).Rows(0)("Value")
                    Return strChqId
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    'GetAutoNum Function
    '-------------------------------------------------------------------
    '============================================================================
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsTdy As New DataSet
            Dim objEnv As TTEnvolope.Envolope
            objXMLMsg.FuncGetXMLString(strXML, dsTdy, DS, StrErrMsg)
            strScrID = dsTdy.Tables(0).Rows(0)("evScrId")
            strUsrID = dsTdy.Tables(0).Rows(0)("evUsrId")
            strLang = dsTdy.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = dsTdy.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsTdy.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = dsTdy.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsTdy.Tables(0).Rows(0)("evDateTime")
            ' Per-request key built from user, screen and time with spaces removed. For example,
            ' "U1", "S9" and "10 30" give "U1S91030". It keys the connection and every data call.
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsTdy.Tables(0).Rows(0)("evBrId")
            ' The connection string comes from configuration on every call, not from the request.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
        'End of Reuse as it is Code to be in all function calls in the Function call layer
    End Function
    'AssgnEvToStr Sub
    '============================================================================

    '****************************BEGIN OF PROCEDURE HEADER******************************
    'Objective          : Used to set screencollection to Dataset Values
    'Parameters         : Dataset,Itmname,Itmval
    'Return Values      : None
    '--------------------------------------------------------------------------------
    '----------------------------------------------------------------------------

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds a string column named ItmName to SAM_tBrMst and writes the same value into its
        ' rows. The loop bound comes from the first table in DSet. A column name that already
        ' exists makes Columns.Add throw, and the Catch rethrows.
        Try
            Dim i As Integer
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(i).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    'AssignToDS Function

    '============================================================================
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Reads the next sequence value, then calls SetNextValue with it. If that response's
        ' "Changed" is not "0", its "Value" replaces the one read. With no tables or rows it
        ' returns Nothing.
        Dim dsAutoNum, ds As DataSet
        Try
            dsAutoNum = New DataSet
            ds = New DataSet
            With objSeqGen
                dsAutoNum = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsAutoNum.Tables.Count > 0 Then
                    If dsAutoNum.Tables(0).Rows.Count > 0 Then
                        Dim strChqTypId As String
                        strChqTypId = dsAutoNum.Tables(0).Rows(0)("Value")
                        ds = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strChqTypId, strPurpose, "", strBrID), "")
                        If ds.Tables(0).Rows(0)("Changed") <> "0" Then strChqTypId = ds.Tables(0).Rows(0)("Value")
                        Return strChqTypId
                    End If
                End If
            End With
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function



    'SetAutoNum Function
    '--------------------------------------------------------------------------------

    '============================================================================
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Fills the shared ds field from the request, then returns objsys.FnRtnListItem for the
        ' purpose as XML, using empty question and column collections. No connection is opened
        ' here.
        Dim COLN As New Collection
        Dim Ques As New Collection
        Dim Ableid, abscatid As String
        Dim WPTempSet As New DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select
            ' Called before the list fetch on the same objsys instance.
            objsys.FuncInitComp()
            WPTempSet = objsys.FnRtnListItem(strUnqID, strPurpose, Ques, COLN)
            Dim strCaption As String
            strCaption = objTheDll.FnDSToXML(WPTempSet)
            strCaption = strCaption
            Return strCaption
        Catch ex As Exception
            Throw
        Finally
            WPTempSet = Nothing
        End Try
    End Function
    '-------------------------------------------------------------------
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Any non-empty value changes the upload path so that it also creates the parent's pending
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
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Schema used when FuncGetXMLString fills ColnEntVar. It must be set before the fetch, set,
    ''' UI-event, init or list methods run.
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
    ''' Uses the strUnqID and strConn left by an earlier call that ran FnAssgnEvToStr, and returns
    ''' only the status element of the check.
    ''' </summary>
    Public Function FnValidationFilepath(ByVal filepath As String)
        objDATxn.FuncCreateConnection(strUnqID, strConn)
        StrRet = objdal.FnFilepathValidation(strUnqID, filepath)
        objDATxn.FuncCloseConnection(strUnqID)
        Return StrRet(0)
    End Function


End Class
End Namespace
