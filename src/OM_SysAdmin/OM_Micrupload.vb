Imports System.Data
Imports System.IO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace OM_SysAdmin
''' <summary>
''' Handles a screen that validates, queues and then approves or rejects a batch upload described by
''' one SAM_tPurpose row (purpose key plus row count and amount totals). Every public entry point
''' except FnInitPage first calls FnAssgnEvToStr, which copies the event header of the incoming XML
''' into class fields: user, language, operation tag, menu, business date, branch and a connection
''' key. Each entry point then parses the screen XML into a DataSet, opens a connection under that
''' key, and branches on the operation tag or on the clicked control. Validation writes a result
''' file; upload stores the screen XML as an unauthorized entry. FnSetToDB later approves or rejects
''' that entry inside one transaction, and every path closes the connection before returning or
''' rethrowing.
''' </summary>
Public Class OM_Micrupload

#Region " "

    ' Commond Decalration 
    Private strXmlVal, strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag; FnFetchFrmDB acts on "U" and FnSetToDB on "A" and "R".
    ''' </summary>
    Private strOPRTN As String
    Private strMnuID As String
    Private StringXml, strScrMVal As String
    Private strTblName, strConn As String
    ''' <summary>
    ''' strUnqID is the key under which the connection, transaction and every unauthorized-store
    ''' call are tracked, so all of them must use the same value for one request.
    ''' </summary>
    Private strUnqID, strPkid As String
    Private StrMsgId As String
    Private strDtTime As String
    ''' <summary>
    ''' Screen XML passed to validation and to the unauthorized store; FnFetchFrmDB and FnSetToDB
    ''' unescape it, and the view branch of FnCallFrmUIEvent does too.
    ''' </summary>
    Private strscreenxml As String
    Private ColnEntVar() As Collection ' Normal Collection 
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Declared with upper bound 2, so each array has three slots; slot 0 carries a status, where
    ''' "-1" is treated as success, and slot 1 carries the reply XML.
    ''' </summary>
    Private StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Messages accumulate here across a call through FuncAppendMessage, and the result is
    ''' serialised into the reply by FuncSetXMLString.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private dsobj As New DataSet
    Private ds As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private TxnFlag As Boolean

#End Region

#Region "Object Creation "

    Private StrBranchId As String

    ''DE Declaration
    Private str(2), StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per As String
    Private strOptionType, StrCusId As String
    Private strLang, strbusnsdt As String

    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdal As New WELNONO.DAL_SysAdmin.DAL_Micrupload
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objbl As New WELNONO.BL_SysAdmin.BL_Micrupload
    Private objadd As New DAL_Address
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private strreturn() As String
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#End Region

#Region " "
    ''' <summary>
    ''' For operation tag "U", returns the pending unauthorized copy of the screen, keyed by the
    ''' HDU_PK_ID control value, instead of the posted data.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsXML As DataSet
        Dim dsOptions As New DataSet
        Dim StrUnAuthRet() As String
        Try
            ' Must run first, because the connection, the operation switch and the lookups below
            ' read the fields it fills.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsXML)
            ' The same XML is parsed twice: once against ScrXmlSchema into ColnEntVar, and once
            ' into the options DataSet.
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsXML, StrErrMsg, ScrXmlSchema)
            Call objXMLMsg.FuncGetXMLString(XMLStr, dsOptions, dsXML, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsXML)
            ' Unescaping turns entity-encoded brackets back into markup, so "&lt;Row&gt;" becomes
            ' "<Row>".
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            ' The DPurpose value in the first SAM_tPurpose row is the record key for the
            ' unauthorized store; an empty table throws here, and the catch closes the connection.
            strScrMVal = dsXML.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case Is = "U"
                    strPkid = dsXML.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrUnAuthRet = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' Slot 1 of the lookup is XML whose first cell itself holds the stored screen
                    ' XML, so it is parsed twice: the outer document into dsobj and that cell into
                    ' dsun.
                    dsobj = objTheDll.FnXMLToDS(StrUnAuthRet(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    ' "-1" marks success, the same convention FnSetToDB reads from
                    ' FnInsertHdrDetl.
                    StrRet(0) = "-1"
                    objDATxn.FuncCloseConnection(strUnqID)
                    Return StrRet

            End Select
            objDATxn.FuncCloseConnection(strUnqID)

        Catch ex As Exception
            'CLOSE CONNECTION
            objDATxn.FuncCloseConnection(strUnqID)
            ' Rethrows with the original stack after the connection has been closed.
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Approves ("A") or rejects ("R") a pending upload. Both paths run in a ReadCommitted
    ''' transaction, so the unauthorized-store change and the header/detail insert commit or roll
    ''' back together.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim dsXML As DataSet
        Dim dsOptions As New DataSet
        Dim MsgId As String
        Dim StrList_1(), StrList_2() As String
        Dim Pur, TotRows, TotAmt, TotDrAmt As String
        Try
            'Read
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsXML)
            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsXML, StrErrMsg, ScrXmlSchema)
            Call objXMLMsg.FuncGetXMLString(XMLStr, dsOptions, dsXML, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsXML)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            strScrMVal = dsXML.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            ' The totals are read from the same row as the purpose key and passed unchanged as
            ' strings to FnInsertHdrDetl.
            TotRows = dsXML.Tables("SAM_tPurpose").Rows(0)("Totrows")
            TotAmt = dsXML.Tables("SAM_tPurpose").Rows(0)("Totamt")
            TotDrAmt = dsXML.Tables("SAM_tPurpose").Rows(0)("TotDrAmt")
            Pur = dsXML.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case Is = "A"
                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    ' Maps the approval result codes. "1" inserts, then on "-1" deletes the
                    ' pending entry and commits (P003), otherwise rolls back (V082). "2" commits
                    ' without inserting (P003). "3", "4" and "5" give P009, P010 and P007 and are
                    ' rolled back below.
                    StrList_2 = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If StrList_2(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, Pur, TotRows, TotAmt, TotDrAmt, strOPRTN)
                        If StrRet(0) = "-1" Then
                            ' The pending entry is deleted inside the same transaction, so it
                            ' disappears only if the inserted data is committed.
                            StrList_1 = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        If StrRet(0) = "-1" Then
                            MsgId = "P003"
                        Else
                            MsgId = "V082"
                        End If
                    ElseIf StrList_2(0) = "2" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        MsgId = "P003"
                    ElseIf StrList_2(0) = "3" Then
                        MsgId = "P009"
                    ElseIf StrList_2(0) = "4" Then
                        MsgId = "P010"
                    ElseIf StrList_2(0) = "5" Then
                        MsgId = "P007"
                    End If
                    ' Code "1" has already committed or rolled back in its own branch and code "2"
                    ' has committed, so only the remaining codes need a rollback here.
                    If StrList_2(0) <> "1" AndAlso StrList_2(0) <> "2" Then objDATxn.FuncRollbackTransaction(strUnqID)
                    ' The message text is the resource for MsgId in the user's language.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, MsgId, "PROCESS", objTheDll.FNReadResource(MsgId, strLang, "MSG"))
                Case Is = "R"
                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    ' A rejection still calls FnInsertHdrDetl, passing tag "R", and commits only
                    ' when that insert returns "-1"; otherwise it rolls back and reports V082.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, Pur, TotRows, TotAmt, TotDrAmt, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"))
                    End If
            End Select
            ' Slot 1 becomes the screen XML with the accumulated messages, while slot 0 keeps the
            ' status from FnInsertHdrDetl.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXML, StrErrMsg)
            objDATxn.FuncCloseConnection(strUnqID)
            Return StrRet
        Catch ex As Exception
            ' Any failure undoes the open transaction before the connection is closed and the
            ' exception rethrown.
            objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles button events: BTNBtnView validates the upload and writes a result file at filnm,
    ''' and BTNBtnUpload stores the screen for authorization.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Dim dsXML As DataSet
        Dim dsOptions As New DataSet
        Dim MsgId As String
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsXML)
            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsXML, StrErrMsg, ScrXmlSchema)
            Call objXMLMsg.FuncGetXMLString(xmlstr, dsOptions, dsXML, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(dsXML)
            ' The upload branch stores strscreenxml as FnDSToXML produced it, because the
            ' unescaping below happens only in the view branch.
            strScrMVal = dsXML.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' On "-1" the reply is just the screen XML; on any other status, slot 1 holds XML
                ' rows with GLHeadId and RowNumber, which are reported below.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXML, StrErrMsg)
                Else
                    Dim fs As FileStream = Nothing
                    ' The file is deleted and recreated empty, so it lists only this run's rows;
                    ' the empty Using block closes the handle so AppendText can reopen the file.
                    If System.IO.File.Exists(filnm) Then
                        System.IO.File.Delete(filnm)
                    End If
                    If Not System.IO.File.Exists(filnm) Then
                        fs = System.IO.File.Create(filnm)
                        Using (fs)
                        End Using
                    End If
                    Dim temp As String
                    Dim dass As DataSet
                    dass = objTheDll.FnXMLToDS(strreturn(1), "")
                    Dim i As Integer
                    ' With no rows, i stays 0, the loop below does not run and the message reports
                    ' a count of 0.
                    If dass.Tables(0).Rows.Count > 0 Then
                        i = dass.Tables(0).Rows.Count
                    End If
                    ' The row count is placed into the V002 resource text, which opens the
                    ' validation message.
                    temp = clsXMLMessage.FnAssgnMsgParam(i.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    If System.IO.File.Exists(filnm) Then
                        For j As Integer = 0 To i - 1
                            ' VB does not process escape sequences, so "\n" is a literal backslash
                            ' and n. Two rows give the V002 text followed by "\nGLHeadID:101|Row
                            ' Number:3\nGLHeadID:0|Row Number:7".
                            temp = temp + "\n" + "GLHeadID:" + dass.Tables(0).Rows(j)("GLHeadId") + "|" + "Row Number:" + dass.Tables(0).Rows(j)("RowNumber")
                            ' The file gets one line per row, in the same form but with the label
                            ' spelled GLHeadId.
                            Dim record As String = "GLHeadId:" + dass.Tables(0).Rows(j)("GLHeadId") + "|" + "Row Number:" + dass.Tables(0).Rows(j)("RowNumber")
                            Dim WriteNumber As StreamWriter = File.AppendText(filnm)
                            WriteNumber.WriteLine(record)
                            ' A GLHeadId of "0" adds a separate V002 message of type "Pending"
                            ' with the fixed text in amp.
                            If dass.Tables(0).Rows(j)("GLHeadId") = "0" Then
                                Dim amp As String = "Upload Transaction is not approved"
                                Dim message As String = clsXMLMessage.FnAssgnMsgParam(amp, objTheDll.FNReadResource("V002", strLang, "MSG"))
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Pending", amp)
                                StrLclRet(0) = "-2"
                            End If
                            WriteNumber.Close()
                        Next
                    End If


                    ' The whole list built in temp goes out as one VALIDATION message.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", temp)
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXML, StrErrMsg)

                End If
            End If

            If ctrlname = "BTNBtnUpload" Then
                StrDispFld = ""
                ' With a parent menu set, the parent's pending entry is looked up first. On "0",
                ' ParentXML is inserted under the parent menu, and only if that returns "-1" is
                ' this screen's entry inserted. Any other lookup status inserts only this screen's
                ' entry.
                If Not _ParentMnuId = "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                MsgId = "0"
                            End If
                        Else
                            MsgId = "0"
                        End If

                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            MsgId = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If strreturn(0) <> "-1" Then
                        MsgId = "0"
                    End If
                End If
                ' Slot 1 is replaced by the screen XML with the messages, and slot 0 keeps the
                ' last insert status.
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXML, StrErrMsg)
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
    ''' Builds the initial reply from the schema alone, with no event parsing and no connection; the
    ''' DataSet is named DETAIL and the status is "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsXML, DSET As DataSet
        Dim dsTemp As New DataSet
        Dim StrInit() As String = New String(2) {}
        Try
            DSET = New DataSet
            dsXML = New DataSet
            DSET.DataSetName = "DETAIL"
            Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DSET, StrErrMsg, ScrXmlSchema)
            Call objXMLMsg.FuncGetXMLString(strxml, dsXML, DSET, StrErrMsg)
            StrInit(0) = "-1"
            StrInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSET, StrErrMsg)
            Return StrInit
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value without advancing it and returns the Value column of the first
    ''' row; with no rows it returns nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsAutogen_Src As New DataSet
        Dim dsSeq As New DataSet
        Dim strNewValue As String
        Try

            dsAutogen_Src = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsAutogen_Src.Tables(0).Rows.Count > 0 Then
                strNewValue = dsAutogen_Src.Tables(0).Rows(0).Item("Value")
                Return strNewValue
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Copies the event header from the first row of the event table into class fields and reads
    ''' the connection string from configuration; the parsed screen comes back through dsScr.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScr As DataSet)
        Dim dsEvt As New DataSet
        Try
            Call objXMLMsg.FuncGetXMLString(strXML, dsEvt, dsScr, StrErrMsg)
            strScrID = dsEvt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvt.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsEvt.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsEvt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEvt.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsEvt.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsEvt.Tables(0).Rows(0).Item("evDateTime")
            ' The key joins user, screen and time and then drops spaces, so "U1", "S9" and
            ' "10:00:05 AM" give "U1S910:00:05AM".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            ' StrOprBrId is the branch used in every unauthorized-store call.
            StrOprBrId = dsEvt.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to SAM_tBrMst and sets it to ItmVal in rows up to the row
    ''' count of the DataSet's first table.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For I As Integer = 0 To (DSet.Tables(0).Rows.Count - 1)
                DSet.Tables("SAM_tBrMst").Rows(I).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches the next sequence value and then sets it. If the set call reports Changed other than
    ''' "0", its returned Value is used instead, so a fetched "105" can come back as "106".
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strNewValue As String
        Dim dsSeq As New DataSet
        Try


            dsSeq = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If dsSeq.Tables.Count > 0 Then
                If dsSeq.Tables(0).Rows.Count > 0 Then
                    strNewValue = dsSeq.Tables(0).Rows(0).Item("Value")
                    dsSeq = objTheDll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strNewValue, strPurpose, "", strBrID), "")
                    If dsSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        strNewValue = dsSeq.Tables(0).Rows(0).Item("Value")
                    End If
                    Return strNewValue
                End If
            End If
        Catch ex As Exception
            Throw
        Finally


        End Try
    End Function
    ''' <summary>
    ''' Parses the event header and screen, initializes the list component, and returns the list for
    ''' strPurpose as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim Autoid, TypeId As New Collection
        Dim dsList As New DataSet
        Dim m_XMLStr As String
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, ScrXmlSchema)
            Select Case strPurpose
                Case Is = "BSOPR"
                Case Is = "CY"
            End Select

            objsys.FuncInitComp()

            dsList = objsys.FnRtnListItem(strUnqID, strPurpose, Autoid, TypeId)
            m_XMLStr = objTheDll.FnDSToXML(dsList)
            Return m_XMLStr

        Catch ex As Exception
            Throw
        Finally
            dsList = Nothing
        End Try
    End Function
#End Region

#Region "PROPERTYS"

    ''' <summary>
    ''' Parent fields are set by the caller before BTNBtnUpload and decide whether a parent entry is
    ''' written.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Its value decides which upload path runs; an empty value skips the parent lookup.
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
    ''' Stored as the parent's unauthorized entry when the parent lookup returns "0".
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
    ''' Schema passed to every parse that fills ColnEntVar.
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
    Private StrOprBrId, StrDispFld As String
    Dim dsStat As New DataSet
    Private _ParentMnuId, _ParentScrId As String
    Private _ParentXML As String
    Private StrRetLcl(2), Ret(2) As String
    Private dsDesc As New DataSet
    Private StrCommitFld As String
    Private dsRtn As New DataSet
    Private dsDes As New DataSet
    Private StrEdit As String
    Private StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String

End Class

End Namespace
