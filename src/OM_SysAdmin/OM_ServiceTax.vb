Imports System.Xml
Imports System
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.IO
Imports Microsoft.VisualBasic.DateAndTime
Namespace OM_SysAdmin
Public Class OM_ServiceTax

    ''' <summary>
    ''' Result array with indices 0 to 2, of which only 0 and 1 are filled: slot 0 holds the status
    ''' code ("-1" marks success in the shown flows) and slot 1 holds the response XML built by
    ''' FuncSetXMLString.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    ''' <summary>
    ''' Set in every public method from the DPurpose column of the first SAM_tPurpose row, and used
    ''' as the record key for all pending-record calls on objuna.
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Built by FnAssgnEvToStr from user id, screen id and event date-time, with spaces removed,
    ''' and used as the key for opening, transacting on and closing the connection.
    ''' </summary>
    Dim strUnqID As String
    Dim strPkid As String
    Dim StrMsgId As String
    Dim strDtTime As String
    Dim strscreenxml As String
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Messages are appended to this element during a call, and it is never reset, so messages from
    ''' earlier calls on the same instance are still present in later responses.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim TxnFlag As Boolean
    '*********** Variables start here *****
    Dim StrBrid As String
    Dim str(2) As String
    Dim StrEffDt As String
    Dim StrMinsalary As String
    Dim StrNo_Times As String
    Dim StrTax_Per As String
    Dim strOptionType As String
    Dim StrCusId As String
    Dim strLang As String
    Dim strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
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
    '*********** Variables end here *****
    'DAL Varaibles----------------------
    'Commond Class Object creation
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_ServiceTax
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    '*** Declaration for Data Transfer Tool
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_SysAdmin.BL_ServiceTax
    Dim objadd As New DAL_Address
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    '*** End of Declaration for Data Transfer Tool

    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Reads the event, opens a keyed connection and, for operation tag "U" only, loads the pending
    ''' record named by HDU_PK_ID and returns it as screen XML with status "-1". For any other tag
    ''' the Select matches nothing and the function ends without a Return, so the caller receives
    ''' Nothing.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim Ds As New DataSet
        Dim StrScrData As DataSet
        Dim dsRowCount As DataSet
        Dim chk As Integer
        Dim strStatus As String
        Dim strNo As String
        Dim strUnAuth() As String
        Try
            ' Must run before anything else, because it fills strUnqID, strConn, strOPRTN,
            ' strLang, strMnuID and StrOprBrId, which every later line depends on.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, StrScrData)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, StrScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, Ds, StrScrData, StrErrMsg)

            ' Opens the connection registered under strUnqID; the Finally block closes it with the
            ' same key, even when an exception is rethrown.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            'screen xml value

            strscreenxml = objTheDll.FnDSToXML(StrScrData)
            ' The serialized dataset has escaped angle brackets, so "&lt;Row&gt;" becomes "<Row>"
            ' again; only these two entities are restored, and "&amp;" is left as it is.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' Throws when the SAM_tPurpose table is missing or has no rows, before any operation
            ' is dispatched.
            strScrMVal = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN
                Case "U"
                    strPkid = StrScrData.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strUnAuth = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' The pending record comes back as XML in slot 1, and the first cell of its
                    ' first row itself holds the stored screen XML, so it is converted twice to
                    ' reach dsun.
                    dsobj = objTheDll.FnXMLToDS(strUnAuth(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    ' Called before FuncSetXMLString, so whatever it applies to ColnEntVar is
                    ' reflected in the serialized response.
                    Call objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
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
    ''' Approves ("A") or rejects ("R") a pending record inside a RepeatableRead transaction,
    ''' writing header and detail rows through objdal.FnInsertHdrDetl with the totals taken from
    ''' SAM_tPurpose. The array returned by that insert replaces StrRet, so its slot 0 decides the
    ''' commit or rollback and the message code.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim Ds As New DataSet
        Dim StrScrData As DataSet
        Dim dsRowCount As DataSet
        Dim chk As Integer
        Dim strStatus As String
        Dim strNo As String
        Dim strMsgCd As String
        Dim strDelRet() As String
        Dim strApprRet() As String


        Try
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, StrScrData)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, StrScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, Ds, StrScrData, StrErrMsg)

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            'screen xml value

            strscreenxml = objTheDll.FnDSToXML(StrScrData)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Dim TotRows As String
            Dim Totamt As String
            Dim TotDrAmt As String
            Dim Purpose As String

            ' Each of these values is converted implicitly from the row's object value to a
            ' string; a DBNull value makes the conversion throw, and the Catch block then rolls
            ' back.
            TotRows = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
            Totamt = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("Totamt")
            TotDrAmt = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("TotDrAmt")
            Purpose = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN

                Case "A"

                    ' The transaction starts before approval, so the approval, the insert and the
                    ' removal of the pending record commit or roll back together.
                    Call objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

                    ' Slot 0 of the approval result chooses the path: "1" proceeds to the insert,
                    ' while "2" to "5" only select a message code.
                    strApprRet = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    StrRet(0) = strApprRet(0)

                    If strApprRet(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, Purpose, TotRows, Totamt, TotDrAmt, strOPRTN)

                        ' The pending record is deleted only when the insert succeeded; otherwise
                        ' everything done since FuncBeginTransaction is undone.
                        If StrRet(0) = "-1" Then
                            strDelRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            Call objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            Call objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If

                        ' For example, approval "1" followed by insert "-1" gives P003, and
                        ' approval "1" followed by an insert returning "0" gives a rollback and
                        ' V082.
                        If StrRet(0) = "-1" Then
                            strMsgCd = "P003"
                        Else
                            strMsgCd = "V082"
                        End If

                    ElseIf strApprRet(0) = "2" Then
                        strMsgCd = "P003"
                    ElseIf strApprRet(0) = "3" Then
                        strMsgCd = "P009"
                    ElseIf strApprRet(0) = "4" Then
                        strMsgCd = "P010"
                    ElseIf strApprRet(0) = "5" Then
                        strMsgCd = "P007"
                    End If

                    ' Results other than "1" did not end the transaction above, so it is committed
                    ' here. A result outside "1" to "5" leaves strMsgCd as Nothing, and that value
                    ' is still appended below.
                    If strApprRet(0) <> "1" Then
                        Call objDATxn.FuncCommitTransaction(strUnqID)
                    End If

                    ' The message text is read from resources by code and user language, and the
                    ' code is recorded under the PROCESS category.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCd, "PROCESS", objTheDll.FNReadResource(strMsgCd, strLang, "MSG"), "")

                Case "R"

                    Call objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

                    ' The reject result in StrLclRet is not inspected; whether the transaction
                    ' commits depends only on the insert below, called with operation tag "R".
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, Purpose, TotRows, Totamt, TotDrAmt, strOPRTN)
                    If StrRet(0) = "-1" Then

                        Call objDATxn.FuncCommitTransaction(strUnqID)

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")

                    Else

                        Call objDATxn.FuncRollbackTransaction(strUnqID)

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")

                    End If

            End Select

            ' The response is built from the incoming screen data plus the accumulated messages.
            ' For tags other than "A" and "R", no transaction is started and StrRet keeps whatever
            ' an earlier call left in it.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, StrScrData, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            ' Any exception after FuncBeginTransaction undoes the partial approval or rejection
            ' before it is rethrown.
            Call objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Dispatches on the control name. "BTNBtnView" validates the screen XML and writes each
    ''' failing row to the file filnm. "BTNBtnUpload" stores the screen, and when needed the parent
    ''' screen, as pending records. The method returns the class-level strreturn, so for any other
    ''' control name the caller gets whatever a previous call left in it.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)

        Dim Ds As New DataSet
        Dim StrScrData As DataSet
        Dim strStatus As String
        Dim strUpldStat As String
        Dim LineVal As String

        Try
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, StrScrData)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, StrScrData, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, Ds, StrScrData, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            'screen xml value
            strscreenxml = objTheDll.FnDSToXML(StrScrData)
            ' Entity restoration happens only inside the view branch, so the upload branch stores
            ' strscreenxml with its angle brackets still escaped.
            strScrMVal = StrScrData.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            If ctrlname = "BTNBtnView" Then
                ' For Validation 
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' A status of "-1" means the response is simply the screen echoed back; any other
                ' status means slot 1 holds XML listing the failing rows.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, StrScrData, StrErrMsg)
                Else
                    Dim FL As FileStream = Nothing

                    ' The file is deleted and then recreated empty, so each validation run lists
                    ' only its own failures.
                    If IO.File.Exists(filnm) Then
                        IO.File.Delete(filnm)

                    End If

                    If Not IO.File.Exists(filnm) Then


                        FL = IO.File.Create(filnm)

                        ' The Using block disposes the new FileStream at once, so the file is no
                        ' longer held open when AppendText reopens it for each row.
                        Using FL

                        End Using
                    End If

                    Dim Ds_MatDtl As DataSet
                    Ds_MatDtl = objTheDll.FnXMLToDS(strreturn(1), "")
                    Dim i As Integer
                    ' When there are no rows, i stays 0, the loop below does nothing and the
                    ' message reports a count of 0.
                    If Ds_MatDtl.Tables(0).Rows.Count > 0 Then
                        i = Ds_MatDtl.Tables(0).Rows.Count
                    End If

                    'Message Return 
                    Dim strMessage As String
                    ' Inserts the failing-row count into the V002 resource text.
                    strMessage = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(i.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))

                    If IO.File.Exists(filnm) Then
                        For j As Integer = 0 To i - 1

                            ' Visual Basic does not process escape sequences, so the two
                            ' characters backslash and n are appended as they are. For GLHeadId
                            ' 1001 and RowNumber 4, this adds "\nGLHeadID:1001|Row Number:4".
                            strMessage = (strMessage & "\n" & "GLHeadID:") + Ds_MatDtl.Tables(0).Rows(j).Item("GLHeadId") + "|" + "Row Number:" + Ds_MatDtl.Tables(0).Rows(j).Item("RowNumber")


                            LineVal = "GLHeadId:" + Ds_MatDtl.Tables(0).Rows(j).Item("GLHeadId") + "|" + "Row Number:" + Ds_MatDtl.Tables(0).Rows(j).Item("RowNumber")

                            Dim objWrite As System.IO.StreamWriter
                            ' The file is opened, appended to and closed once per row, so each
                            ' failing row ends up on its own line.
                            objWrite = IO.File.AppendText(filnm)
                            objWrite.WriteLine(LineVal)
                            objWrite.Close()
                        Next

                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMessage, "")
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, StrScrData, StrErrMsg)

                End If
            End If


            If ctrlname = "BTNBtnUpload" Then
                ' The display field is cleared, so every pending record inserted in this branch
                ' carries an empty display value.
                StrDispFld = ""
                Call objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                ' When a parent menu is set, the parent's pending record is looked up first. A
                ' status of "0" means none exists, so the parent XML is inserted and then this
                ' screen's XML. Any other status means it already exists, so only this screen is
                ' inserted.
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                ' "0" marks a failed insert; strUpldStat stays Nothing when every
                                ' insert succeeds, and that leads to a commit below.
                                strUpldStat = "0"
                            End If
                        Else
                            strUpldStat = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            strUpldStat = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If Not strreturn(0) = "-1" Then
                        strUpldStat = "0"
                    End If
                End If
                If strUpldStat = "0" Then
                    Call objDATxn.FuncRollbackTransaction(strUnqID)
                Else
                    Call objDATxn.FuncCommitTransaction(strUnqID)
                End If
                ' Only slot 1 is replaced with the response, so slot 0 still holds the status of
                ' the last FnInsertUnAuth call.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, StrScrData, StrErrMsg)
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
    ''' Builds the first page response without touching the database: the request is parsed with the
    ''' screen schema into dsDtl and echoed back with status "-1". The local StrRet hides the class
    ''' field, so this call leaves the field unchanged.
    ''' </summary>
    Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim dsDtl As New DataSet
            Dim dsCr As New DataSet
            Dim DSEdit As New DataSet
            Dim StrRet(2) As String

            dsDtl.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDtl, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsCr, dsDtl, StrErrMsg)

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDtl, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch without advancing it, and returns
    ''' Nothing when the result has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Dim DsAutoNum As New DataSet
        Dim StrAutoNum As New DataSet
        Dim StrVal As String


        Try
            '******************  For Auto Numbering Check  ******************
            DsAutoNum = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If DsAutoNum.Tables(0).Rows.Count > 0 Then
                StrVal = DsAutoNum.Tables(0).Rows(0).Item("Value")
                Return StrVal
            End If
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Copies the event fields from the first row of the event table into class fields that the
    ''' other methods share. For example, user "ADM", screen "ST01" and date-time "T 1" give
    ''' strUnqID "ADMST01T1". The connection string is read again from configuration on every call.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim DsEvDet As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, DsEvDet, DS, StrErrMsg)
            strScrID = DsEvDet.Tables(0).Rows(0).Item("evScrId")
            strUsrID = DsEvDet.Tables(0).Rows(0).Item("evUsrId")
            strLang = DsEvDet.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = DsEvDet.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = DsEvDet.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = DsEvDet.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = DsEvDet.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID & strScrID & strDtTime

            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = DsEvDet.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to SAM_tBrMst and sets it to ItmVal in each row. Adding a
    ''' column whose name already exists throws, and the row count is taken from Tables(0), so that
    ''' table must not have more rows than SAM_tBrMst.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim I As Integer
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For I = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(I).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Get Next SeqNum for AutoNumbering
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Dim DsAutoNum As New DataSet
        Dim StrAutoNum As New DataSet
        Dim StrVal As String


        Try
            '******************  For Auto Numbering Check  ******************
            DsAutoNum = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If DsAutoNum.Tables.Count > 0 Then
                If DsAutoNum.Tables(0).Rows.Count > 0 Then
                    StrVal = DsAutoNum.Tables(0).Rows(0).Item("Value")
                    StrAutoNum = objTheDll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, StrVal, strPurpose, "", strBrID), "")
                    ' For example, GetNextValue gives "105"; if SetNextValue replies with Changed
                    ' "1" and Value "106", then "106" is returned, and with Changed "0" it stays
                    ' "105".
                    If StrAutoNum.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        StrVal = StrAutoNum.Tables(0).Rows(0).Item("Value")
                    End If
                    Return StrVal
                End If
            End If

        Catch ex As Exception
            Throw

        Finally
        End Try

    End Function

    'End Of Function setautoNum
    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim ListItem As Collection
        Dim listSubItem As Collection
        ListItem = New Collection
        listSubItem = New Collection
        Dim strResult As String
        Dim dsExecute As New DataSet

        Try
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"
                    strPurpose = strPurpose
                Case "CY"
                    strPurpose = strPurpose
            End Select
            ' FuncInitComp is called on objsys just before its FnRtnListItem.
            Call objsys.FuncInitComp()
            dsExecute = objsys.FnRtnListItem(strUnqID, strPurpose, listSubItem, ListItem)
            strResult = objTheDll.FnDSToXML(dsExecute)
            Return strResult

        Catch ex As Exception
            Throw
        Finally
            ' The XML string has already been built and returned by this point, so clearing the
            ' reference does not affect the result.
            dsExecute = Nothing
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
    ''' When this is not empty, the upload branch of FnCallFrmUIEvent also makes sure a pending
    ''' record exists under this menu id.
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
    ''' Stored as the parent's pending record when the upload branch finds none under ParentMnuId.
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
    ''' Passed to every schema-based FuncGetXMLString call, so it must be set before any public
    ''' method runs.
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
End Class
End Namespace
