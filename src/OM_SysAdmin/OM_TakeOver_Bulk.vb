Option Explicit On
Imports System.Xml

Imports TTDataAccess.FRW.TTDataAccess

Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTGLCommon
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized

Imports WELNONO.DAL_SysAdmin
Imports WELNONO.BL_SysAdmin
Imports WELNONO.DAL_WELNONO
Imports System.IO

Namespace OM_SysAdmin

Public Class OM_TakeOver_Bulk

#Region "Variable Initialization"
    'Variable Initialization
    Dim StrRet(2) As String
    ''' <summary>
    ''' Arrays declared with (2) have indices 0 to 2; throughout this class element 0 carries a
    ''' status code and element 1 the response screen XML.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strXML As String 'XML Message

    ''' <summary>
    ''' FnAssgnEvToStr overwrites these event fields at the start of every entry call, and strOPRTN
    ''' then selects the branch taken in FnFetchFrmDB and FnSetToDB.
    ''' </summary>
    Private strScrID As String 'to store user's screen id from xml string
    Private strUsrID As String 'to store user's id from xml string
    Private strOPRTN As String 'local variable to read screen data element value
    Private strMnuID As String

    Dim StringXml As String

    ''' <summary>
    ''' Built as Purpose and DPurpose joined by a bar, so Purpose "B1" with DPurpose "Load" gives
    ''' "B1|Load"; this string is the key passed to every unauthorized-queue call.
    ''' </summary>
    Private strScrMVal As String 'screen xml as well as master value
    Private strTblName As String 'table name
    ''' <summary>
    ''' Read from objBConfg by FnAssgnEvToStr and used only to open the connection registered under
    ''' strUnqID.
    ''' </summary>
    Private strConn As String 'connection string
    ''' <summary>
    ''' Handle under which objDATxn tracks the open connection and transaction; each create, begin,
    ''' commit, rollback and close call must pass the same value.
    ''' </summary>
    Private strUnqID As String 'unique id    
    ''' <summary>
    ''' Filled only in the "U" branch of FnFetchFrmDB from the HDU_PK_ID column of TBLCONTROLDEF.
    ''' </summary>
    Private strPkid As String
    Private StrMsgId As String 'MESSAGE ID

    Private strDtTime As String 'to store date time from xml string
    Private strscreenxml As String

    ''' <summary>
    ''' Filled from the request XML by FuncGetXMLString, then passed back to FuncSetXMLString to
    ''' build each response, and read by FnRtnEntColValue for the business date.
    ''' </summary>
    Private ColnEntVar() As Collection
#Region "Declaration For SchemaProperty"
    'Declaration For SchemaProperty
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' The schema value is set through ScrXmlSchema and given to FuncGetXMLString on every parse;
    ''' the caption is only stored and handed back by its property.
    ''' </summary>
    Private _ScrXmlCaption As String
#End Region

#Region "Declartion For Error Handler"
    'Declartion For Error Handler
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
#End Region

#Region "Variable declaration"
    'Variable declaration
    Dim dsobj As New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Private TxnFlag As Boolean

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
    ''' <summary>
    ''' Set through the properties below; when _ParentMnuId is not empty, an upload also queues
    ''' _ParentXML under the parent menu id in the same transaction.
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
    Dim dsRtn As New DataSet
    Dim dsDes As New DataSet
    Dim StrEdit As String
    Dim StrBrName As String
    Dim StrBrRefCode As String
    Dim StrBrManager As String

    Dim StrDesignation As String

#End Region
#Region "Declaration programmer defined objects"
    'Programmer defined objects
    Private objBSyGen As New clsWELNONOGEN
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDraft As New DAL_Draft
    Private objXMLMsg As New clsXMLMessage
    Private objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Handles the unauthorized queue: fetching, inserting, approving, rejecting and deleting
    ''' entries keyed by menu id, strScrMVal and branch.
    ''' </summary>
    Private objuna As New TTUnAuthorized
    ''' <summary>
    ''' Screen-specific data access used here for the value-date check, the bulk validation and the
    ''' header/detail insert.
    ''' </summary>
    Private objdal As New DAL_TakeOver_Bulk
    Dim objBSGen As New clsWELNONOGEN
    Private objBConfg As New CBS_Config
    ''' <summary>
    ''' Connection and transaction manager; every call on it is keyed by strUnqID.
    ''' </summary>
    Private objDATxn As New DAComCon
    Private objbl As New BL_TakeOver_Bulk
    Private objadd As New DAL_Address
    Private objsys As New DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#End Region
#End Region

#Region "FnFetchFrmDB reads data from database for display"
    'FnFetchFrmDB: Reads data from database for display
    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim dsTemp As New DataSet
        Dim dsMain As DataSet 'data set variable
        Dim ArrDim() As String
        Dim strINValue As String
        Dim strOuValue As String
        Dim dsMst As DataSet


        ' Only the "U" operation tag builds a result here; for any other tag the Select matches
        ' nothing and the function ends without an explicit Return, so it yields Nothing.
        Try

            ' Must run first: it sets strUnqID, strConn, strOPRTN and the other event fields that
            ' the parse, the connection and the branch below depend on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsMst)
            'converts xml string to dataset
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsMst, StrErrMsg, _ScrXmlSchema)
            'preparing message element collection from xml string
            objXMLMsg.FuncGetXMLString(XMLStr, dsTemp, dsMst, StrErrMsg)
            'open connection
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Angle brackets that serialization escaped are restored so embedded markup reads as
            ' XML again, e.g. "&lt;R&gt;" becomes "<R>".
            strscreenxml = objTheDll.FnDSToXML(dsMst)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            strScrMVal = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + dsMst.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case strOPRTN
                Case "U"
                    strPkid = dsMst.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' Element 1 of the FnGETUnAuth result is XML whose first table's first cell is
                    ' itself the queued screen XML, so it takes two FnXMLToDS passes to reach
                    ' dsun.
                    ArrDim = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(ArrDim(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    ' Refreshes ColnEntVar with the record-status values for this key, so the
                    ' response built from dsun carries them.
                    objsys.FnReturnRecStatusEnt(strUnqID, _
                                                   strLang, _
                                                   strMnuID, _
                                                   strScrMVal, _
                                                  ColnEntVar, _
                                                  strOPRTN, _
                                                  StrOprBrId, _
                                                  "N", _
                                                  "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    ' The integer -1 becomes the string "-1", which is the success status this
                    ' class uses, as the "-1" checks in FnSetToDB show.
                    StrRet(0) = -1
                    Return StrRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every path, exceptions included, so the connection opened under strUnqID is
            ' always released.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "FnSetToDB inerts or updates data to the database"

    ''' <summary>
    ''' Approves ("A") or rejects ("R") a queued bulk record; the queue action and the header/detail
    ''' insert share one transaction, so they are committed or rolled back together.
    ''' </summary>
    Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ' XML message to be formated
        'Return value to calling page
        Dim dsTemp As New DataSet 'dataset variable used in temporary purpose
        Dim dsMain As DataSet 'data set variable
        Dim dsMst As DataSet
        Dim strAuth As String
        Dim strBrDesc As String
        Dim strBrCode As String
        Dim strVal As String
        Dim strMsgNo As String

        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsMst)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsMst, StrErrMsg, _ScrXmlSchema)
            'preaparing message element collection from xml string

            'preparing message element collection from xml string
            objXMLMsg.FuncGetXMLString(XMLStr, dsTemp, dsMst, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            'Check whether the record has to be approved/rejected. If record is to be approved/rejected carry-out
            'necessary action and delete from unauthorized file and exit
            strscreenxml = objTheDll.FnDSToXML(dsMst)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + dsMst.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Dim Purpose As String
            Dim strTotRows As String, strValueDt As String, strDesc As String
            ' These first-row values from SAM_tPurpose are the arguments FnInsertHdrDetl needs for
            ' both approve and reject.
            Purpose = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Purpose")
            strValueDt = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
            strTotRows = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
            strDesc = dsMst.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case strOPRTN
                Case "A"
                    'TransactionIn
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    Dim arr() As String
                    ' Result code "1" continues to the insert; "2" to "5" only choose a message
                    ' code; any other value leaves strVal unset.
                    arr = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    StrRet(0) = arr(0)
                    If arr(0) = "1" Then
                        ' StrRet is replaced by the insert result; "-1" means success, after which
                        ' the queue entry is deleted and everything is committed, otherwise
                        ' everything is rolled back.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, strValueDt, strDesc, strTotRows, strAuth, strOPRTN)
                        If StrRet(0) = "-1" Then

                            Dim retarr() As String
                            retarr = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            'TxnComit
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If

                        ' On success the method returns at once with P023 appended, so the shared
                        ' append and response build further down are skipped.
                        If StrRet(0) = "-1" Then
                            strMsgNo = StrRet(1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Apporved", "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsMst, StrErrMsg)
                            Return StrRet
                        Else
                            ' The transaction was already rolled back above, and since arr(0) is
                            ' "1" the commit below is skipped; only the V082 message is added.
                            strVal = "V082"
                        End If

                    ElseIf arr(0) = "2" Then
                        strVal = "P003"
                    ElseIf arr(0) = "3" Then
                        strVal = "P009"
                    ElseIf arr(0) = "4" Then
                        strVal = "P010"
                    ElseIf arr(0) = "5" Then
                        strVal = "P007" 'Row already Approved
                    End If
                    ' Closes the transaction with a commit when approval returned anything other
                    ' than "1"; the "1" path has already committed or rolled back.
                    If arr(0) <> "1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' The message text comes from the resource file for strVal in the user's
                    ' language.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strVal, "PROCESS", objTheDll.FNReadResource(strVal, strLang, "MSG"), "")
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' Only the insert result decides commit or rollback here; the FnReject result
                    ' kept in StrLclRet is not examined.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, Purpose, strValueDt, strDesc, strTotRows, strAuth, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If

            End Select
            ' Builds the response for every path except the early approval return; StrRet(0) keeps
            ' the last status it was given.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsMst, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Any exception rolls back the open transaction before rethrowing, and Finally then
            ' closes the connection.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region


#Region "FnCallFrmUIEvent"
    ''' <summary>
    ''' Dispatches on ctrlname: "BTNBtnView" validates the upload and writes failing rows to filnm,
    ''' and "BTNBtnUpload" queues the screen for authorization; the returned array is the strreturn
    ''' field, so another control name returns whatever that field already holds.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Dim dsOpnDepst As New DataSet
        Dim dsMst As DataSet
        Dim AcctType As String
        Dim strLine As String
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsMst)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsMst, StrErrMsg, _ScrXmlSchema)
            'preparing message element collection from xml string
            objXMLMsg.FuncGetXMLString(xmlstr, dsOpnDepst, dsMst, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsMst)
            ' The Valuedt value, despite the variable name, is what the value-date check below
            ' receives.
            AcctType = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Valuedt")
            strScrMVal = dsMst.Tables("SAM_tPurpose").Rows(0).Item("Purpose") + "|" + dsMst.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            If ctrlname = "BTNBtnView" Then

                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                ' A status of "0" means the value date failed, so a V002 validation message with
                ' the "Value Date" argument is returned with status "0" and no file is written.
                StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, AcctType)
                If StrLclRet(0) = "0" Then
                    Dim varArgval As String
                    varArgval = clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", varArgval, "")
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsMst, StrErrMsg)
                    Return StrLclRet
                End If
                ' Validation runs on the unescaped screen XML; "-1" means nothing to report,
                ' otherwise element 1 holds XML of the failing rows.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsMst, StrErrMsg)
                Else

                    Dim fp As FileStream = Nothing
                    ' The file is deleted and recreated empty so it lists only this run's rows;
                    ' Using disposes the create handle at once, so AppendText can open the file
                    ' later.
                    If File.Exists(filnm) Then
                        File.Delete(filnm)
                    End If
                    'Create the file.
                    If Not (File.Exists(filnm)) Then
                        fp = File.Create(filnm)
                        Using (fp)
                        End Using
                    End If

                    Dim dsRows As DataSet

                    Dim RowsCount As Integer

                    dsRows = objTheDll.FnXMLToDS(strreturn(1), "")

                    ' RowsCount stays 0 when there are no rows, so the loop below does not run and
                    ' only the count goes into the message.
                    If (dsRows.Tables(0).Rows.Count > 0) Then

                        RowsCount = dsRows.Tables(0).Rows.Count

                    End If
                    Dim varArgval As String
                    ' The message argument starts with the row count, and each row appends a
                    ' literal "\n" (Visual Basic does not treat backslash as an escape), e.g.
                    ' Acctid "A1", RowNumber "3" adds "\nAcctid:A1|Row Number:3".
                    varArgval = clsXMLMessage.FnAssgnMsgParam(RowsCount.ToString(), objTTDepr.FNReadResource("V002", strLang, "MSG"))

                    If File.Exists(filnm) Then
                        Dim i As Integer
                        For i = 0 To (RowsCount - 1)
                            varArgval = varArgval + "\n" + "Acctid:" + dsRows.Tables(0).Rows(i).Item("Acctid") + "|" + "Row Number:" + dsRows.Tables(0).Rows(i).Item("RowNumber")

                            strLine = "Acctid:" + dsRows.Tables(0).Rows(i).Item("Acctid") + "|" + "Row Number:" + dsRows.Tables(0).Rows(i).Item("RowNumber")

                            ' Each row opens, writes and closes the file, so every line is on disk
                            ' before the next append.
                            Dim sw1 As StreamWriter = File.AppendText(filnm)
                            sw1.WriteLine(strLine)
                            sw1.Close()

                        Next
                    End If

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", varArgval, "")
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsMst, StrErrMsg)

                End If


            End If

            If ctrlname = "BTNBtnUpload" Then
                Dim BtnDetail As String
                ' The display field is emptied before queuing, and the transaction makes the
                ' parent and child inserts all or nothing.
                StrDispFld = ""
                objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' With a parent menu set, a fetch result of "0" inserts the parent XML first and
                ' inserts the child only if that returned "-1"; any other fetch result inserts
                ' only the child.
                If _ParentMnuId <> "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                BtnDetail = "0"
                            End If
                        Else
                            BtnDetail = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            BtnDetail = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If strreturn(0) <> "-1" Then
                        BtnDetail = "0"
                    End If
                End If
                ' BtnDetail is "0" only when an insert did not return "-1", and then every queue
                ' insert of this call is rolled back.
                If BtnDetail = "0" Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                Else
                    objDATxn.FuncCommitTransaction(strUnqID)
                End If
                ' Rebuilds element 1 from the current screen data and messages, overwriting the
                ' insert result text.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsMst, StrErrMsg)

            End If

            Return strreturn
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection after either button path or an exception.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region


#Region "FnDeleteFrmDB"
    'FnDeleteFrmDB: delete each record from the database based on its primary key
    Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function
#End Region

    ''' <summary>
    ''' Builds the initial screen: parses the template into a dataset named DETAIL, sets Valuedt to
    ''' the EVBUSNSDT business date from ColnEntVar, and returns status "-1"; it neither calls
    ''' FnAssgnEvToStr nor opens a connection.
    ''' </summary>
    Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsbulk As New DataSet
            Dim dstemp As New DataSet
            Dim dsdet As New DataSet
            Dim strrt(2) As String
            dsbulk.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsbulk, StrErrMsg, _ScrXmlSchema)
            'preparing message element collection from xml string occuring template
            objXMLMsg.FuncGetXMLString(strxml, dstemp, dsbulk, StrErrMsg)
            dsbulk.Tables("SAM_tPurpose").Rows(0).Item("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")
            strrt(0) = "-1"
            strrt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsbulk, StrErrMsg)
            Return strrt

        Catch
            Throw
        End Try
    End Function
#Region "FnGetNextVal:Generated sequence number"

    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch without advancing it; when no row
    ''' comes back it ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        'objectct variable
        'Variable Declaration
        Dim dsNextVal As New DataSet
        Dim dsSetNxtVal As New DataSet
        Dim StrSigActDesc As String
        Try
            With objSeqGen
                dsNextVal = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsNextVal.Tables(0).Rows.Count > 0 Then
                    StrSigActDesc = dsNextVal.Tables(0).Rows(0).Item("Value")
                    Return StrSigActDesc
                End If
            End With
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "FnAssgnEvToStr reads event values from xml string"

    ''' <summary>
    ''' Takes the first row of the event table from the request XML and copies its values into the
    ''' shared fields that the calling entry point relies on.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsEvnt As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsEvnt, DS, StrErrMsg)
            strScrID = dsEvnt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvnt.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsEvnt.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsEvnt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEvnt.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsEvnt.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsEvnt.Tables(0).Rows(0).Item("evDateTime")
            ' Example: user "U1", screen "S2" and evDateTime "T 9" give "U1S2T 9", and removing
            ' spaces gives "U1S2T9".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsEvnt.Tables(0).Rows(0).Item("evBrId")
            ' The connection string comes from configuration on each call, not from the request.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FnAssignToDS adds a column with its value to each row"

    ''' <summary>
    ''' Adds a string column to SAM_tBrMst and sets it on the rows; DataColumnCollection.Add throws
    ''' if a column with that name already exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intRow As Integer
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, System.Type.GetType("System.String"))
            For intRow = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(intRow).Item(ItmName) = ItmVal.ToString()
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "FnSetAutoNum updates sequence number"

    ''' <summary>
    ''' Reads the next value and then stores it through SetNextValue; when Changed is not "0" the
    ''' returned Value wins, e.g. Get "105" with Set Changed "1" and Value "106" returns "106",
    ''' while Changed "0" returns "105".
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        'objectct variable
        'Variable Declaration
        Dim dsNextVal As New DataSet
        Dim dsSetNxtVal As New DataSet
        Dim StrSigActDesc As String
        Try
            With objSeqGen
                dsNextVal = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsNextVal.Tables.Count > 0 Then
                    If dsNextVal.Tables(0).Rows.Count > 0 Then
                        StrSigActDesc = dsNextVal.Tables(0).Rows(0).Item("Value")
                        dsSetNxtVal = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, StrSigActDesc, strPurpose, "", strBrID), "")
                        If dsSetNxtVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            StrSigActDesc = dsSetNxtVal.Tables(0).Rows(0).Item("Value")
                        End If
                        Return StrSigActDesc
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function
#End Region

#Region "FnRtnListItem"

    ''' <summary>
    ''' Sets the event fields into the shared ds, then asks objsys for the list items of strPurpose
    ''' with two empty collections and returns the result as XML; the Select cases do nothing.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim coln As New Collection
        Dim colnval As New Collection
        Dim ds3 As New DataSet
        Dim strVal As String
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select
            objsys.FuncInitComp()
            ds3 = objsys.FnRtnListItem(strUnqID, strPurpose, colnval, coln)
            strVal = objTheDll.FnDSToXML(ds3)
            strVal = strVal
            Return strVal
        Catch ex As Exception
            Throw
        Finally
            ' Clears the local dataset reference on every path.
            ds3 = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Stored and returned only; nothing else in this class reads it.
    ''' </summary>
    Property ParentScrId() As String
        Get
            Return _ParentScrId

        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When this is set to a non-empty value, the upload path checks and queues the parent entry as
    ''' well.
    ''' </summary>
    Property ParentMnuId() As String
        Get
            Return _ParentMnuId

        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Queued under the parent menu id when the upload path inserts the parent entry.
    ''' </summary>
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Must be set before any entry call, since each parse passes it as the schema.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
End Namespace
