Imports System
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports System.IO.StringReader
Imports WELNONO.BL_SysAdmin
Imports WELNONO.BL_SysAdmin.BL_BranchPosting
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.DAL_SysAdmin.DAL_BranchPosting
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDataTypes
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTError
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports TTDataAccess.FRW.TTDataAccess


Namespace OM_SysAdmin
''' <summary>
''' Serves a screen that posts a batch of entries under a purpose. Each public entry point first
''' parses the event XML into the shared fields through FnAssgnEvToStr. It then opens a connection
''' keyed by strUnqID and works through the data layer and the unauthorized-record store. Most entry
''' points return a string array whose element 0 is a status code and element 1 the screen XML
''' rebuilt with the accumulated messages.
''' </summary>
Public Class OM_BranchPosting

#Region "Variable Declation"

    ''' <summary>
    ''' Shared result array (indices 0 to 2, as VB sizes arrays by upper bound); element 0 holds
    ''' "-1" for success, and element 1 the XML sent back to the screen.
    ''' </summary>
    Private StrRet(2) As String ' To Store Returning values
    ''' <summary>
    ''' Holds intermediate results, from a reject call or a validation step, before they are copied
    ''' into StrRet or returned directly.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strXML As String
    Private strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; FnFetchFrmDB acts on "U", and FnSetToDB acts on "A"
    ''' (approve) and "R" (reject).
    ''' </summary>
    Private strOPRTN As String
    Private strMnuID As String
    Private StringXml As String
    ''' <summary>
    ''' Key of the pending record, built as Purpose and DPurpose joined by a pipe; with Purpose
    ''' "SAL" and DPurpose "HQ" it is "SAL|HQ". It identifies the record in every approve, reject,
    ''' fetch and insert call on objuna.
    ''' </summary>
    Private strScrMVal As String
    Private strTblName As String
    Private strConn As String
    ''' <summary>
    ''' Connection and transaction key shared by every objDATxn and data-layer call in one request;
    ''' FnAssgnEvToStr sets it before any connection is opened.
    ''' </summary>
    Private strUnqID As String
    Private strPkid As String
    Private StrMsgId As String
    Private strDtTime As String
    ''' <summary>
    ''' Serialized screen DataSet; the data-layer validations and the unauthorized insert receive it
    ''' after entity-encoded angle brackets are turned back into literal ones.
    ''' </summary>
    Private strscreenxml As String                      ' TT-Log Added 20121130
    ''' <summary>
    ''' Entity values parsed from the event XML; FuncSetXMLString needs them to rebuild the response
    ''' XML.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ScrXmlSchema As String, _ScrXmlCaption As String
    ''' <summary>
    ''' Message accumulator; FuncAppendMessage adds entries inside this root element, and
    ''' FuncSetXMLString embeds the result in the returned XML.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private dsobj As DataSet = New DataSet
    Private ds As DataSet = New DataSet
    Private dssel As DataSet = New DataSet
    Private dsun As DataSet = New DataSet
    Private TxnFlag As Boolean
    Private StrBrid As String
    Private str(2) As String
    Private StrEffDt As String
    Private StrMinsalary As String
    Private StrNo_Times As String
    Private StrTax_Per As String
    Private strOptionType As String
    Private StrCusId As String
    Private strLang As String
    Private strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private StrOprBrId As String             ' Branch ID maintained while Login
    ''' <summary>
    ''' Passed to every FnInsertUnAuth call; the upload handler sets it to an empty string before
    ''' inserting.
    ''' </summary>
    Private StrDispFld As String ' Field Value which is inserted into un-authorization

    Private dsStat As DataSet = New DataSet
    Private StrRetLcl(2) As String
    Private Ret(2) As String
    Private dsDesc As DataSet = New DataSet
    Private StrCommitFld As String
    Private dsRtn As DataSet = New DataSet
    Private dsDes As DataSet = New DataSet
    Private StrEdit As String
    Private StrBrName As String
    Private StrBrRefCode As String
    Private StrBrManager As String
    Private StrDesignation As String
#End Region

#Region "Declaration Of Object"

    Private objBSyGen As New clsWELNONOGEN
    Private objTheDll As New StrManip
    Private objDraft As New DAL_Draft
    Private objXMLMsg As New clsXMLMessage
    Private objSeqGen As New DAComCon_SeqCreator
    Private objuna As New TTUnAuthorized
    Private objdal As New DAL_BranchPosting
    Private objBSGen As New clsWELNONOGEN
    Private objBConfg As New CBS_Config
    Private objDATxn As New DAComCon
    Private objbl As New BL_BranchPosting
    Private objadd As New DAL_Address
    Private objsys As New clsWELNONO

    ''' <summary>
    ''' Result array used by FnCallFrmUIEvent; the view and upload handlers both fill it, and the
    ''' method returns it at its end.
    ''' </summary>
    Private strreturn(2) As String
    Private objTTDepr As New StrManip

#End Region

    ''' <summary>
    ''' Loads a pending record for display. For "U" it reads the pending key from TBLCONTROLDEF,
    ''' fetches the stored record from the unauthorized store and rebuilds the screen XML from it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsScr As DataSet

        Dim dsRes As DataSet = New DataSet
        Try
            ' Must run first: it fills strUnqID, strConn, strOPRTN and the language that the later
            ' steps use.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsScr)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsRes, dsScr, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScr)

            ' Turns entity-encoded angle brackets back into literal ones, so any markup held
            ' inside field values is stored as real XML.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = dsScr.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsScr.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Select Case strOPRTN
                Case "U"
                    strPkid = dsScr.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim arrDispFld() As String = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' Element 1 of the fetched record is XML whose first cell is itself XML, so
                    ' the content is parsed twice to reach the stored screen data.
                    dsobj = objTheDll.FnXMLToDS(arrDispFld(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    ' "-1" signals success to the caller; the Finally block still closes the
                    ' connection after this early return.
                    StrRet(0) = "-1"
                    Return StrRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the early return and rethrown exceptions, so the
            ' connection keyed by strUnqID is always released.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Commits or discards a pending posting. Approve ("A") and reject ("R") each run inside one
    ''' transaction, and the final header/detail write is passed the operation tag so it can record
    ''' which action was taken.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        '---------Variables-------
        Dim Dscr As DataSet
        Dim strBrName As String
        Dim strPurpose As String
        Dim strPurposeDt As String
        Dim strCreditGL As String
        Dim strDebitGL As String
        Dim strTotAmount As String
        Dim strTotRows As String
        Dim strMsgId As String
        Dim strMsg As String
        Dim Ret() As String
        '------------------------

        Dim dsRes As DataSet = New DataSet
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, Dscr)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, Dscr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsRes, Dscr, StrErrMsg)

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            strscreenxml = objTheDll.FnDSToXML(Dscr)

            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            strScrMVal = Dscr.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + Dscr.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            ' These header values come from the first row of SAM_tPurpose and are handed unchanged
            ' to FnInsertHdrDetl; DPurpose is sent as the branch name.
            strPurpose = Dscr.Tables("SAM_tPurpose").Rows(0)("Purpose")
            strPurposeDt = Dscr.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            strCreditGL = Dscr.Tables("SAM_tPurpose").Rows(0)("CreditGL")
            strDebitGL = Dscr.Tables("SAM_tPurpose").Rows(0)("DebitGL")
            strTotRows = Dscr.Tables("SAM_tPurpose").Rows(0)("Totrows")
            strTotAmount = Dscr.Tables("SAM_tPurpose").Rows(0)("Totamt")
            strBrName = Dscr.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Select Case strOPRTN

                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dalIsoLatest)

                    ' Ret(0) from FnApprove chooses the path. "1" lets the posting proceed, while
                    ' "2" to "5" are each mapped to a message id below without writing anything.
                    Ret = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If Ret(0) = "1" Then
                        ' The header/detail write happens in the same transaction as the approval,
                        ' so a failed write rolls back the approval too.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strPurpose, strPurposeDt, strBrName, strTotRows, strTotAmount, strOPRTN)
                        If StrRet(0) = "-1" Then
                            ' The pending record is removed only after a successful write, then
                            ' everything is committed together.
                            Ret = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If

                        If StrRet(0) = "-1" Then
                            strMsg = StrRet(1)
                            ' The write's returned text is substituted into message P023, and the
                            ' result is prefixed with "Approved," before being appended as a
                            ' PROCESS message.
                            strMsg = clsXMLMessage.FnAssgnMsgParam(strMsg, objTheDll.FNReadResource("P023", strLang, "MSG"))
                            strMsg = "Approved," & strMsg
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", strMsg, "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Dscr, StrErrMsg)

                            strMsgId = "P003"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgId, "PROCESS", objTheDll.FNReadResource(strMsgId, strLang, "MSG"), "")
                            Return StrRet
                        Else
                            ' When the write fails, the rollback above has already ended the
                            ' transaction, and V082 is reported.
                            strMsgId = "V082"
                        End If
                    ElseIf Ret(0) = "2" Then
                        strMsgId = "P003"
                    ElseIf Ret(0) = "3" Then
                        strMsgId = "P009"
                    ElseIf Ret(0) = "4" Then
                        strMsgId = "P010"
                    ElseIf Ret(0) = "5" Then
                        strMsgId = "P007"
                    End If
                    If Ret(0) <> "1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgId, "PROCESS", objTheDll.FNReadResource(strMsgId, strLang, "MSG"), "")

                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dalIsoLatest)
                    ' The rejection is recorded first; the header/detail write with tag "R" runs
                    ' only if FnReject returned "-1", otherwise its result becomes the method's
                    ' result.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strPurpose, strPurposeDt, strBrName, strTotRows, strTotAmount, strOPRTN)
                    Else
                        StrRet = StrLclRet
                    End If
                    ' One outcome check covers both steps: commit with P004 on success, or roll
                    ' back with V082 on either failure.
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If
            End Select
            ' Rebuilds the screen XML with the messages gathered for both branches; StrRet(0)
            ' keeps whatever status the branch left.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Dscr, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Undoes any open transaction before rethrowing, so a failure between begin and commit
            ' leaves no partial approval or rejection.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles screen button events. "BTNBtnView" runs a chain of data-layer validations that stops
    ''' at the first failure, returning "0" with a V002 message. "BTNBtnUpload" queues the screen,
    ''' and when a parent menu is set also its parent, as pending records.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)

        Dim dsres As DataSet = New DataSet
        Dim dsScr As DataSet
        Dim strPurposeDt As String
        Dim ErrMsg As String
        Dim temperror As String
        Dim CounSel As Integer
        Dim b As Integer
        Dim dsellcl As DataSet

        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsScr)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dsres, dsScr, StrErrMsg)

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsScr)
            strPurposeDt = (dsScr.Tables("SAM_tPurpose").Rows(0)("Valuedt"))
            strScrMVal = dsScr.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsScr.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            If ctrlname = "BTNBtnView" Then

                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                ' A "0" from the value-date check means the date is not acceptable and stops the
                ' chain at the first step.
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, strPurposeDt)

                If StrLclRet(0) = "0" Then
                    temperror = clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", temperror, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                    Return StrLclRet
                End If


                Dim dt As DataTable
                ' Each returned row is one failed account. Two rows with Remarks "A1", row 3 and
                ' "B2", row 7 produce "A1 and RowNumber - 3,B2 and RowNumber - 7," as the message
                ' parameter.
                dt = objdal.FnValidateAcctID_Verify(strscreenxml, strUnqID)
                If dt.Rows.Count >= 1 Then
                    For i = 0 To dt.Rows.Count - 1 Step 1
                        Dim AccountID = dt.Rows(i)("Remarks").ToString()
                        Dim RowNo = dt.Rows(i)("ROwNo").ToString()
                        ErrMsg = ErrMsg + AccountID + " and RowNumber - " + RowNo + ","
                    Next
                    temperror = clsXMLMessage.FnAssgnMsgParam(ErrMsg, objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", temperror, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                    Return StrLclRet
                Else
                    ' Reached only when the first account check finds no failing rows; this second
                    ' check matches each account against its branch.
                    StrLclRet = objdal.FnValidateAcctID(strscreenxml, strUnqID)
                    If StrLclRet(0) = "0" Then
                        temperror = clsXMLMessage.FnAssgnMsgParam("AcctID. BrID and AcctID was Mismatch", objTheDll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", temperror, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                        Return StrLclRet
                    End If
                End If


                StrLclRet = objdal.FnValidateGlheadid(strscreenxml, strUnqID)
                If StrLclRet(0) = "0" Then
                    temperror = clsXMLMessage.FnAssgnMsgParam("GlheadID", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", temperror, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                    Return StrLclRet
                End If

                StrLclRet = objdal.FnValidateNegAmt(strscreenxml, strUnqID)
                If StrLclRet(0) = "0" Then
                    temperror = clsXMLMessage.FnAssgnMsgParam("Amount. Negative Amount Should not Allow", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", temperror, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                    Return StrLclRet
                End If

                StrLclRet = objdal.FnValidateFilename(strscreenxml, strUnqID)
                If StrLclRet(0) = "0" Then
                    temperror = clsXMLMessage.FnAssgnMsgParam("Excel. Excel Already Exists", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", temperror, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                    Return StrLclRet
                End If

                ' Last validation: a "-1" means no duplicate consumer codes, and the screen XML is
                ' returned with that status.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID) ' Validate Duplicate Consumercode

                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                Else
                    Dim sw As System.IO.FileStream = Nothing
                    ' Deleting and then creating the file leaves it empty, so the duplicate list
                    ' written below reflects only this run.
                    If File.Exists(filnm) Then
                        File.Delete(filnm)
                    End If

                    If Not File.Exists(filnm) Then
                        sw = File.Create(filnm)
                        ' The empty Using block disposes the FileStream at once, releasing the
                        ' handle before File.AppendText reopens the file.
                        Using sw
                        End Using
                    End If
                    Dim S As String

                    Dim sw1 As System.IO.StreamWriter
                    dsellcl = objTheDll.FnXMLToDS(strreturn(1), "")

                    ' CounSel stays 0 when no duplicate rows came back, so the loop below writes
                    ' nothing and the message carries the count "0".
                    If dsellcl.Tables(0).Rows.Count > 0 Then
                        CounSel = dsellcl.Tables(0).Rows.Count
                    End If
                    temperror = clsXMLMessage.FnAssgnMsgParam(CounSel.ToString(), objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    If File.Exists(filnm) Then
                        For b = 0 To CounSel - 1 Step 1
                            ' In VB "\n" is the two characters backslash and n, not a line break,
                            ' so the entries are joined with that literal text in the screen
                            ' message.
                            temperror = temperror + "\n" + "Consumer Code:" + dsellcl.Tables(0).Rows(b)("Consumercode") + "|" + "Row Number:" + dsellcl.Tables(0).Rows(b)("RowNumber")
                            S = "Consumer Code:" + dsellcl.Tables(0).Rows(b)("Consumercode") + "|" + "Row Number:" + dsellcl.Tables(0).Rows(b)("RowNumber")
                            ' The file is reopened and closed for each duplicate, adding one line
                            ' such as "Consumer Code:X|Row Number:5".
                            sw1 = File.AppendText(filnm)
                            sw1.WriteLine(S)
                            sw1.Close()
                        Next

                    End If

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", temperror, "")
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
                End If
            End If

            If ctrlname = "BTNBtnUpload" Then
                Dim Dispfld As String
                StrDispFld = ""
                ' With a parent menu set, the parent record is queued first from ParentXML, and
                ' only when no pending parent exists yet.
                If Not (_ParentMnuId = "") Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    ' "0" from the fetch means no pending parent record exists; the parent is
                    ' inserted and, only if that succeeds, the child screen record follows.
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not (strreturn(0) = "-1") Then
                                Dispfld = "0"
                            End If
                        Else
                            Dispfld = "0"
                        End If
                    Else
                        ' A parent record is already pending, so only the child screen record is
                        ' added under the current menu.
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) = "-1" Then
                        Else
                            Dispfld = "0"
                        End If
                    End If
                Else
                    ' Recomputes the same Purpose|DPurpose key as earlier, then queues the screen
                    ' record alone under the current menu.
                    strScrMVal = dsScr.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + dsScr.Tables("SAM_tPurpose").Rows(0)("DPurpose")
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If (Not (strreturn(0) = "-1")) Then
                        Dispfld = "0"
                    End If
                End If
                ' Element 0 keeps the last FnInsertUnAuth status, while element 1 is replaced with
                ' the rebuilt screen XML.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)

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

    ''' <summary>
    ''' Prepares the screen's first display by defaulting the value date in SAM_tPurpose to the
    ''' business date taken from the entity values (EVBUSNSDT). It returns "-1" with the rebuilt
    ''' XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim Ret(2) As String
            Dim dsScr As New DataSet
            Dim dsres As New DataSet
            Dim dsStat As New DataSet


            ' The DataSet is named "DETAIL" before parsing, which sets the root element name used
            ' when the DataSet is serialized.
            dsScr.DataSetName() = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsScr, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsres, dsScr, StrErrMsg)
            dsScr.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            Ret(0) = "-1"
            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScr, StrErrMsg)
            Return Ret
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value for a purpose and branch without advancing it; with no rows in
    ''' the result, the function reaches its end and returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsResult As New DataSet
        Dim dsCD As New DataSet
        Dim strCDAlf As String
        Try
            With objSeqGen
                dsResult = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsResult.Tables(0).Rows.Count > 0 Then
                    strCDAlf = dsResult.Tables(0).Rows(0)("Value")
                    Return strCDAlf
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Copies the event header fields from the first row of the first parsed table into the shared
    ''' fields. It also builds strUnqID and loads the connection string, so every public method
    ''' calls it before opening a connection.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsMainXML As DataSet
            dsMainXML = New DataSet
            ' DS is passed ByRef and filled here, which is how callers receive the screen DataSet
            ' they later read SAM_tPurpose from.
            objXMLMsg.FuncGetXMLString(strXML, dsMainXML, DS, StrErrMsg)

            strScrID = dsMainXML.Tables(0).Rows(0)("evScrId")
            strUsrID = dsMainXML.Tables(0).Rows(0)("evUsrId")
            strLang = dsMainXML.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = dsMainXML.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsMainXML.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = dsMainXML.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = dsMainXML.Tables(0).Rows(0)("evDateTime")
            ' The key joins user, screen and event time, then drops spaces; user "ab", screen "12"
            ' and time "x y" give "ab12xy".
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsMainXML.Tables(0).Rows(0)("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to SAM_tBrMst and writes ItmVal into each row. Columns.Add
    ''' throws DuplicateNameException if that column already exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1 Step 1
                DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString()
            Next i
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Reads the next sequence value and then stores it back through SetNextValue. If the store
    ''' reports Changed other than "0", the value it returns is used instead of the one read.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsResult As New DataSet
        Dim dsCD As New DataSet
        Dim strCDAlf As String
        Try
            With objSeqGen
                dsResult = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsResult.Tables.Count > 0 Then
                    If dsResult.Tables(0).Rows.Count > 0 Then
                        strCDAlf = dsResult.Tables(0).Rows(0)("Value")
                        dsCD = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strCDAlf, strPurpose, "", strBrID), "")
                        ' "Changed" is compared as text, so only the exact string "0" keeps the
                        ' originally read value.
                        If dsCD.Tables(0).Rows(0)("Changed") <> "0" Then
                            strCDAlf = dsCD.Tables(0).Rows(0)("Value")
                        End If
                        Return strCDAlf
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a purpose code as serialized XML. It parses the event XML only to set
    ''' strUnqID and the entity values, then passes two empty collections to the list query.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ColnNam As Collection = New Collection
        Dim coln As Collection = New Collection
        Dim returnvalue As String
        Dim ds As New DataSet

        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select
            ' Initialization is called on objsys right before the list query that follows.
            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(strUnqID, strPurpose, coln, ColnNam)
            returnvalue = objTheDll.FnDSToXML(ds)
            Return returnvalue
        Catch ex As Exception
            Throw
        Finally
            ds = Nothing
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
    ''' When non-empty, the upload handler queues a pending record for this parent menu before the
    ''' screen's own record.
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
    ''' Parent screen XML stored as the parent's pending record during upload.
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
    ''' Schema passed to every FuncGetXMLString call that fills ColnEntVar; it should be set before
    ''' any public method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ' Add Caption Schema TT 13072011 1400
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
