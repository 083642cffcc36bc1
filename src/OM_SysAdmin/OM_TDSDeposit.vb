Imports System
Imports System.IO
Imports System.DateTime
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW


Imports WELNONO.DAL_SysAdmin
Imports WELNONO.BL_SysAdmin
Namespace OM_SysAdmin
''' <summary>
''' Handles requests for a TDS deposit screen. Each public entry point first parses the incoming XML
''' event message into shared instance fields and a DataSet, opens a connection keyed by a
''' per-request unique ID, acts on the operation tag or the clicked control, and returns a string
''' array holding a status code at index 0 and response XML at index 1. FnCallFrmUIEvent validates
''' screen data or queues it for authorisation, FnFetchFrmDB reloads a queued record for update, and
''' FnSetToDB approves or rejects it in a transaction. FnAssgnEvToStr must run before anything else
''' in a flow, because it sets strUnqID, strConn, strOPRTN and the user and branch fields the other
''' calls pass on.
''' </summary>
Public Class OM_TDSDeposit
    ''' <summary>
    ''' Each array has upper bound 2, so three slots. Callers read the status from index 0 and the
    ''' response XML from index 1.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID, strUsrID, strOPRTN As String
    Dim strMnuID, StringXml As String
    Dim strScrMVal, strTblName, strConn, strUnqID As String
    Dim strPkid As String
    Dim StrMsgId, strDtTime, strscreenxml As String
    Dim ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element, and FuncAppendMessage adds entries to it. As an instance
    ''' field that no method here resets, its messages persist across calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As DataSet = New DataSet
    Dim ds As DataSet = New DataSet
    Dim dssel As DataSet = New DataSet
    Dim dsun As DataSet = New DataSet
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim str() As String = New String(2) {}
    Dim StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per, strOptionType, StrCusId As String
    Dim strLang, strbusnsdt As String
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
    Dim StrBrName, StrBrRefCode As String
    Dim StrBrManager As String
    Dim StrDesignation As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New TTDeveloper.StrManip
    Dim objDraft As New TTDraft.DAL_Draft
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_TDSDeposit
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_SysAdmin.BL_TDSDeposit
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim strreturn() As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Acts only for operation tag "U". For any other tag it reaches End Function, and the String()
    ''' result is Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim ds As DataSet
        Dim dsEvt As New DataSet

        Dim strpromocd As String
        Dim strBrid As String
        Dim strUnAuthRet() As String
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(XMLStr, dsEvt, ds, StrErrMsg)
            ' The connection is identified by strUnqID, and every later data call passes that same
            ' ID. The Finally block closes it on every path, including the early Return.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' After serialising, escaped angle brackets are restored so XML embedded as text
            ' becomes real markup; for example "&lt;ROW&gt;" becomes "<ROW>".
            strscreenxml = objTheDll.FnDSToXML(ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            ' DPurpose from the first row of SAM_tPurpose is the key passed as strScrMVal to the
            ' unauthorised-queue calls. A missing table or row throws here.
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Select Case strOPRTN
                Case "U"
                    ' Reads the pending record's key from TBLCONTROLDEF, then fetches that entry
                    ' from the unauthorised store.
                    strPkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnAuthRet = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(strUnAuthRet(1), "")
                    ' The stored entry is unwrapped twice: the fetched XML becomes dsobj, and the
                    ' first cell of its first table holds the saved screen XML, which is parsed
                    ' into dsun.
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    ' The response is built from the queued data in dsun, not from the request, so
                    ' the screen shows what was submitted for authorisation.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    ' "-1" is the success status, the same value the data-layer calls in this
                    ' class return when they succeed.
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
    ''' Completes a record queued by the upload branch of FnCallFrmUIEvent. "A" approves it and "R"
    ''' rejects it. Each branch runs under a RepeatableRead transaction on the request's connection,
    ''' and the Catch block rolls back before rethrowing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim ds As DataSet
        Dim strMsg As String
        Dim dsobj As New DataSet
        Dim struna() As String
        Dim strAppDt, strEffDt, strBrID, msgid As String
        Dim struna1() As String
        Dim strNumparties, strSnglPartyAmt, strTotamt As String
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsobj, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            ' These values reach FnInsertHdrDetl by position, so the pairing of columns to
            ' variables here fixes what the data layer receives.
            strAppDt = ds.Tables("SAM_tPurpose").Rows(0)("Totrows")
            strNumparties = ds.Tables("SAM_tPurpose").Rows(0)("Totamt")
            strSnglPartyAmt = ds.Tables("SAM_tPurpose").Rows(0)("TotDrAmt")
            strEffDt = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    ' FnApprove returns a code at index 0. Only "1" goes on to the header and
                    ' detail insert; "2" to "5" just choose a message below.
                    struna = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    StrRet(0) = struna(0)
                    If struna(0) = "1" Then
                        ' StrRet is replaced by the data-layer result, where index 0 of "-1" means
                        ' the insert succeeded.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, strEffDt, strAppDt, strNumparties, strSnglPartyAmt, strOPRTN)
                        If StrRet(0) = "-1" Then
                            ' The queue entry is deleted inside the same transaction, so the
                            ' insert and the deletion commit together. On a failed insert, the
                            ' rollback also undoes what FnApprove changed.
                            struna1 = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        If StrRet(0) = "-1" Then
                            msgid = "P003"
                        Else
                            msgid = "V082"
                        End If
                    Else
                        ' Commits even when approval does not proceed, so whatever FnApprove
                        ' recorded for codes other than "1" is kept.
                        objDATxn.FuncCommitTransaction(strUnqID)
                        If struna(0) = "2" Then
                            msgid = "P003"
                        ElseIf struna(0) = "3" Then
                            msgid = "P009"
                        ElseIf struna(0) = "4" Then
                            msgid = "P010"
                        ElseIf struna(0) = "5" Then
                            msgid = "P007"
                        End If
                    End If
                    ' The message text is looked up by id in the user's language and appended
                    ' under the PROCESS category.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, msgid, "PROCESS", objTheDll.FNReadResource(msgid, strLang, "MSG"), "")
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    ' The commit or rollback below depends only on the status from
                    ' FnInsertHdrDetl. A rollback also undoes the rejection made here.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, strEffDt, strAppDt, strNumparties, strSnglPartyAmt, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If
            End Select
            ' The response echoes the request DataSet plus the accumulated messages, and StrRet(0)
            ' keeps the last status set above.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Dispatches on the clicked control. BTNBtnView validates the screen data and writes any
    ''' failing rows to the file filnm, and BTNBtnUpload stores the screen in the unauthorised queue
    ''' for later approval through FnSetToDB.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Dim ds As DataSet
        Dim dsobj As New DataSet
        Dim strchk As String
        Dim strEffDt As String
        Dim dsratehdr As DataSet
        Dim strbrlist, strbrcd As String
        Dim data As String
        Dim idno As Integer
        Dim Result As String
        Dim objfstream As FileStream
        Dim w As StreamWriter
        Dim i As Integer
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, dsobj, ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                ' FnValidationchk returns "-1" when validation passes. Otherwise index 1 holds XML
                ' whose rows carry the GLHeadId and RowNumber columns read below.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

                Else

                    objfstream = Nothing
                    Dim Msg As String
                    ' Any existing file is deleted, and an empty one is created and closed at once
                    ' by Using, so each view starts a fresh report.
                    If File.Exists(filnm) Then
                        File.Delete(filnm)
                    End If
                    If Not File.Exists(filnm) Then

                        objfstream = File.Create(filnm)
                        Using (objfstream)

                        End Using
                    End If



                    ' idno is the number of failing rows. It stays 0 when there are none, so the
                    ' loop below writes nothing.
                    dsratehdr = objTheDll.FnXMLToDS(strreturn(1), "")
                    If (dsratehdr.Tables(0).Rows.Count > 0) Then
                        idno = dsratehdr.Tables(0).Rows.Count
                    End If
                    ' FnAssgnMsgParam puts the row count into the V002 message text.
                    Result = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(idno.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    If (System.IO.File.Exists(filnm)) Then
                        For i = 0 To idno - 1
                            ' VB does not process escape sequences, so "\n" is added as literal
                            ' backslash-n text. A row with GLHeadId 101 and RowNumber 4 adds
                            ' "\nGLHeadID:101|Row Number:4".
                            Result = Result + "\n" + "GLHeadID:" + dsratehdr.Tables(0).Rows(i)("GLHeadId") + "|" + "Row Number:" + dsratehdr.Tables(0).Rows(i)("RowNumber")
                            data = "GLHeadId:" + dsratehdr.Tables(0).Rows(i)("GLHeadId") + "|" + "Row Number:" + dsratehdr.Tables(0).Rows(i)("RowNumber")
                            ' The file is opened in append mode and closed for each row, so every
                            ' line lands after the previous one.
                            w = File.AppendText(filnm)
                            w.WriteLine(data)
                            w.Close()

                        Next
                    End If

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", Result, "")

                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                 End If

            End If
            If ctrlname = "BTNBtnUpload" Then
                StrDispFld = ""
                ' One transaction covers every queue insert below, so they commit or roll back
                ' together.
                objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                ' When a parent menu is set and the fetch returns "0", the parent's XML is queued
                ' first, followed by this screen's entry. Otherwise only this screen's entry is
                ' inserted.
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                ' strchk "0" marks an insert whose status was not "-1", and the
                                ' check below then rolls back the whole transaction.
                                strchk = "0"
                            End If
                        Else
                            strchk = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            strchk = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If Not strreturn(0) = "-1" Then
                        strchk = "0"
                    End If
                End If
                If strchk = "0" Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                Else
                    objDATxn.FuncCommitTransaction(strUnqID)
                End If
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                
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
    ''' Echoes the request back as a DataSet named DETAIL with status "-1". It opens no connection
    ''' and does not call FnAssgnEvToStr, so the session fields keep their earlier values.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsDetl As New DataSet
            Dim dsTemp As New DataSet
            Dim dsTmp As New DataSet
            Dim strRet(2) As String
            dsDetl.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDetl, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsTemp, dsDetl, StrErrMsg)

            strRet(0) = "-1"
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDetl, StrErrMsg)
            Return strRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the Value column from the first row of the sequence generator's result for this
    ''' purpose and branch. With no row, the function returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, _
                            ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strProdCode As String
            Dim ds As New DataSet
            Dim dsTmp As New DataSet
            With objSeqGen
                ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables(0).Rows.Count > 0 Then
                    strProdCode = ds.Tables(0).Rows(0)("Value")
                    Return strProdCode
                End If
            End With
        Catch ex As Exception

            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Copies the event fields from the first row of the parsed message's first table into instance
    ''' fields. A missing ev column throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim Ds1 As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Ds1, DS, StrErrMsg)
            strScrID = (Ds1.Tables(0).Rows(0)("evScrId"))
            strUsrID = (Ds1.Tables(0).Rows(0)("evUsrId"))
            strLang = (Ds1.Tables(0).Rows(0)("evUsrBrwLang"))
            strOPRTN = (Ds1.Tables(0).Rows(0)("evOprtnTag"))
            strMnuID = (Ds1.Tables(0).Rows(0)("evMnuId"))
            strbusnsdt = (Ds1.Tables(0).Rows(0)("evBusnsDt"))
            strDtTime = (Ds1.Tables(0).Rows(0)("evDateTime"))
            ' The unique ID joins user, screen and event time, then strips spaces; for example
            ' "ADMIN", "SCR01" and "12 30 45" give "ADMINSCR01123045".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = (Ds1.Tables(0).Rows(0)("evBrId"))
            ' The connection string is read from configuration on every call.
            strConn = objBConfg.GetCnStr

        Catch ex As Exception

            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to SAM_tBrMst and writes the same value into each row. Adding a column
    ''' name that already exists throws DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString()
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next sequence value and passes it to SetNextValue. If the result's Changed is not
    ''' "0", the Value returned there replaces it. With no table or row, the function returns
    ''' Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strProdCode As String
            Dim ds As New DataSet
            Dim dsTemp As New DataSet
            With objSeqGen
                ds = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strProdCode = ds.Tables(0).Rows(0)("Value")
                        dsTemp = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strProdCode, strPurpose, "", strBrID), "")
                        If dsTemp.Tables(0).Rows(0)("Changed") <> "0" Then
                            strProdCode = dsTemp.Tables(0).Rows(0)("Value")
                        End If
                        Return strProdCode
                    End If
                End If
            End With
        Catch ex As Exception

            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Parses the request into the shared ds field, then returns the list DataSet for strPurpose as
    ''' XML. It opens no connection of its own.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim strlistitem As String
        Dim strListHeads As New Collection
        Dim strListAutho As New Collection
        Dim dsListItm As New DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"

            End Select

            ' FuncInitComp is called before the list is requested.
            objsys.FuncInitComp()
            dsListItm = objsys.FnRtnListItem(strUnqID, strPurpose, strListAutho, strListHeads)



            strlistitem = objTheDll.FnDSToXML(dsListItm)
            strlistitem = strlistitem
            Return strlistitem
        Catch ex As Exception
            Throw
        Finally
            ' The XML string has already been produced, so clearing dsListItm here does not affect
            ' the return value.
            dsListItm = Nothing
        End Try

    End Function

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, this value makes the upload branch of FnCallFrmUIEvent queue a parent entry
    ''' under this menu id.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' The XML queued as the parent entry when ParentMnuId is set.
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
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


End Class
End Namespace
