#Region "Imports"
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports System.Math
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_SysAdmin
Imports WELNONO.DAL_SysAdmin
#End Region


Namespace OM_SysAdmin
Public Class OM_TDSOthers

#Region "Variable Declaration"
    ''' <summary>
    ''' Shared result array returned by the fetch and save paths: index 0 carries the status code,
    ''' where "-1" is treated as success, and index 1 carries the response XML. Because it is a
    ''' field, a later call overwrites what an earlier call left in it.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    Dim strUnqID As String
    Dim strPkid As String
    Dim StrMsgId As String
    Dim strDtTime As String
    Dim strscreenxml As String
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String

    ''' <summary>
    ''' Messages are appended to this element by FuncAppendMessage and sent back inside the response
    ''' XML. It is a field and is never reset, so messages from an earlier call on the same instance
    ''' remain in it.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As New DataSet()
    Dim ds As New DataSet()
    Dim dssel As New DataSet()
    Dim dsun As New DataSet()
    Dim TxnFlag As Boolean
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

    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New DAL_SysAdmin.DAL_TDSOthers
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_SysAdmin.BL_TDSOthers
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Holds the array returned by the unauthorized-record and validation calls in
    ''' FnCallFrmUIEvent, and that method returns it.
    ''' </summary>
    Dim strreturn() As String
    ''' <summary>
    ''' Set through ParentMnuId. When it is non-empty, the upload path also queues a pending record
    ''' under the parent menu, with _ParentXML as that record's content.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim StrOprBrId As String
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet()
    Dim StrCommitFld As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim dsRtn As New DataSet
    Dim dsDes As New DataSet()
    Dim StrEdit As String
    Dim StrBrName As String
    Dim StrBrRefCode As String
    Dim StrBrManager As String
    Dim StrDesignation As String

#End Region
    ''' <summary>
    ''' Loads a pending record for review when the operation tag is "U". It reads the request and
    ''' opens a connection keyed by strUnqID, then looks up the pending entry by the primary key
    ''' sent in the screen XML. The finally block closes the connection whether the call returns or
    ''' throws.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim DSSetXML As New DataSet()
        Dim DSSetDB As DataSet
        Dim dsttype As DataSet
        Dim Totrows As Int32


        Try

            ' Fills the request fields (user, screen, operation, branch and so on), strUnqID and
            ' strConn. Every later step depends on these, so this call must come before the
            ' connection is opened.
            FnAssgnEvToStr(XMLStr, ColnEntVar, DSSetDB)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSSetDB, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, DSSetXML, DSSetDB, StrErrMsg)
            ' The connection is registered under strUnqID, and every later transaction and close
            ' call uses that same key.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            strscreenxml = objTheDll.FnDSToXML(DSSetDB)
            ' Turns escaped angle brackets back into markup so that nested XML inside the dataset
            ' is stored as real XML.
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            ' DPurpose from the first SAM_tPurpose row is the screen match value that identifies
            ' which pending records the approve, reject and insert calls act on. A missing table
            ' or row throws here.
            strScrMVal = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case strOPRTN
                Case "U"
                    ' HDU_PK_ID is the key of the pending record that was selected on the screen.
                    strPkid = DSSetDB.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim UnAuth() As String
                    UnAuth = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' Element 1 of the result is XML. Its first table's first cell holds the
                    ' stored screen XML, which the next line parses a second time to rebuild the
                    ' original entry.
                    dsobj = objTheDll.FnXMLToDS(UnAuth(1))
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    ' The rebuilt pending data, not the incoming request, is what gets serialized
                    ' back to the screen.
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
    ''' Approves ("A") or rejects ("R") a pending entry inside a ReadCommitted transaction. It reads
    ''' the row total, the amount total, the debit-amount total and the purpose from the
    ''' SAM_tPurpose row and passes them to FnInsertHdrDetl. The catch block rolls back and
    ''' rethrows, and the finally block closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim DSSetXML As New DataSet()
        Dim DSSetDB As DataSet
        Dim strLclMsgId As String
        Dim Params As Integer
        Dim errstr As String
        Try

            FnAssgnEvToStr(XMLStr, ColnEntVar, DSSetDB)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, DSSetDB, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, DSSetXML, DSSetDB, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            strscreenxml = objTheDll.FnDSToXML(DSSetDB)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Dim Totrows As String
            Dim Totamt As String
            Dim TotDrAmt As String
            Dim Purpose As String
            Totrows = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
            Totamt = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("Totamt")
            TotDrAmt = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("TotDrAmt")

            Purpose = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case strOPRTN
                Case "A"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    Dim UnAuth() As String
                    ' The approval result code decides the path: "1" writes the header and detail
                    ' rows, while "2" to "5" only choose a message (P003, P009, P010, P007). Any
                    ' other code leaves strLclMsgId unset.
                    UnAuth = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    StrRet(0) = UnAuth(0)
                    If UnAuth(0) = "1" Then
                        ' This replaces StrRet entirely, so after a "1" approval the returned
                        ' status is the insert's status rather than the approval code.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, Purpose, Totrows, Totamt, TotDrAmt, strOPRTN)
                        If StrRet(0) = "-1" Then
                            Dim stg() As String
                            ' The pending entry is removed only after a successful insert, and in
                            ' the same transaction, so the insert and the removal commit together.
                            stg = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        If StrRet(0) = "-1" Then
                            strLclMsgId = "P003"
                        Else
                            strLclMsgId = "V082"
                        End If
                    ElseIf UnAuth(0) = "2" Then
                        strLclMsgId = "P003"
                    ElseIf UnAuth(0) = "3" Then
                        strLclMsgId = "P009"
                    ElseIf UnAuth(0) = "4" Then
                        strLclMsgId = "P010"
                    ElseIf UnAuth(0) = "5" Then
                        strLclMsgId = "P007"
                    End If
                    ' Codes other than "1" wrote nothing that needs undoing beyond the approval
                    ' call itself, so the transaction is committed as-is.
                    If UnAuth(0) <> "1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strLclMsgId, "PROCESS", objTheDll.FNReadResource(strLclMsgId, strLang, "MSG"), "")

                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' The reject result in StrLclRet is not checked. The commit or rollback
                    ' decision rests only on the header and detail insert that follows.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    ' Called with strOPRTN "R", so FnInsertHdrDetl receives the same totals as on
                    ' approval along with the reject operation code.
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, Purpose, Totrows, Totamt, TotDrAmt, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")

                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If

            End Select
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSSetDB, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Handles screen button events. "BTNBtnView" runs validation and writes any failures to filnm.
    ''' "BTNBtnUpload" queues the screen as pending work for authorization. Both paths return
    ''' strreturn, whose element 1 is the response XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Dim DSSetXML As New DataSet()
        Dim DSSetDB As DataSet
        Dim LnRecCnt As Integer
        Dim StrUnAuthFlg As String
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, DSSetDB)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, DSSetDB, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, DSSetXML, DSSetDB, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(DSSetDB)
            strScrMVal = DSSetDB.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            If ctrlname = "BTNBtnView" Then
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")
                ' The whole screen XML goes to a validation check. Status "-1" means nothing
                ' failed, so only the screen data is echoed back.
                strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                If strreturn(0) = "-1" Then
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSSetDB, StrErrMsg)
                Else
                    ' The output file is deleted and recreated empty so that lines appended below
                    ' never mix with a previous run.
                    Dim s As FileStream = Nothing
                    If (File.Exists(filnm)) Then
                        File.Delete(filnm)
                    End If
                    If (Not File.Exists(filnm)) Then
                        s = File.Create(filnm)
                        ' The Using block exists only to close the handle File.Create opened, so
                        ' that File.AppendText can open the file later.
                        Using (s)
                        End Using
                    End If
                    Dim dsResult As DataSet
                    Dim Datrec As String
                    Dim LnCnt As Int32
                    ' The failing rows arrive as XML. If there are no rows, LnCnt stays 0, the
                    ' loop is skipped and the file stays empty.
                    dsResult = objTheDll.FnXMLToDS(strreturn(1))
                    If dsResult.Tables(0).Rows.Count > 0 Then

                        LnCnt = dsResult.Tables(0).Rows.Count
                    End If
                    ' The row count fills the parameter of message V002. For example, 3 failing
                    ' rows give V002 with "3" and produce three lines in the file.
                    Datrec = clsXMLMessage.FnAssgnMsgParam(LnCnt.ToString(), objTTDepr.FNReadResource("V002", strLang, "MSG"))
                    If (File.Exists(filnm)) Then
                        Dim writer As StreamWriter
                        For k As Integer = 0 To LnCnt - 1
                            ' In Visual Basic "\n" is the two characters backslash and n, not a
                            ' line break. Each row adds its GLHeadId and RowNumber to the message
                            ' text.
                            Datrec = Datrec + "\n" + "GLHeadID:" + dsResult.Tables(0).Rows(k).Item("GLHeadId") + "|" + "Row Number:" + dsResult.Tables(0).Rows(k).Item("RowNumber")
                            Dim linemsg$ = "GLHeadId:" + dsResult.Tables(0).Rows(k).Item("GLHeadId") + "|" + "Row Number:" + dsResult.Tables(0).Rows(k).Item("RowNumber")
                            ' The file is opened and closed once per row, so each line is flushed
                            ' before the next row is read.
                            writer = File.AppendText(filnm)
                            writer.WriteLine(linemsg)
                            writer.Close()
                        Next

                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", Datrec, "")
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSSetDB, StrErrMsg)
                End If
            End If
            If ctrlname = "BTNBtnUpload" Then
                'code added for adding unauthorization
                StrDispFld = ""
                ' Every insert in the upload path runs in one transaction. The flag checked below
                ' decides whether it commits or rolls back as a whole.
                objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                If Not _ParentMnuId = "" Then
                    ' The parent's pending record is looked up first. Status "0" is taken to mean
                    ' none exists yet, so one is created from _ParentXML before this screen's own
                    ' record.
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            ' The child record is inserted only when the parent insert returned
                            ' "-1", so the child is never queued alone in this branch.
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                StrUnAuthFlg = "0"
                            End If
                        Else
                            StrUnAuthFlg = "0"
                        End If
                    Else
                        ' A parent record is already pending, so only this screen's record is
                        ' added.
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            StrUnAuthFlg = "0"
                        End If


                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If strreturn(0) <> "-1" Then
                        StrUnAuthFlg = "0"
                    End If
                End If
                'code completed for adding unauthorization
                If StrUnAuthFlg = "0" Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                Else
                    objDATxn.FuncCommitTransaction(strUnqID)
                End If

                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSSetDB, StrErrMsg)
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
#Region "Functions Init Page"
    ''' <summary>
    ''' Sets up the page without a database connection. It parses the request with the screen schema
    ''' and echoes it back with status "-1". The local StrRet hides the field of the same name.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim DSSetXML As New DataSet()
            Dim DSSetDB As New DataSet()
            Dim dsddl As New DataSet()
            Dim StrRet(2) As String

            ' The parsed screen values are placed in a dataset named DETAIL, and that dataset is
            ' what gets serialized back.
            DSSetXML.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DSSetXML, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, DSSetDB, DSSetXML, StrErrMsg)

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSSetXML, StrErrMsg)

            Return StrRet

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


#Region "Get AutoNumber"
    ''' <summary>
    ''' Reads the next sequence value for a purpose and branch without advancing it. It returns
    ''' Value from the first row, or nothing when the sequence XML has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim DsetSeq As New DataSet
        Dim DSetSeqXML As DataSet
        Try
            DsetSeq = New DataSet
            DSetSeqXML = New DataSet
            Dim Value As String
            With objSeqGen
                DsetSeq = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If DsetSeq.Tables(0).Rows.Count > 0 Then
                    Value = DsetSeq.Tables(0).Rows(0).Item("Value")
                    Return (Value)
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "WEB Related Functions"
    ''' <summary>
    ''' Pulls the event header fields from the first row of the first table of the request XML and
    ''' stores them in the shared fields that the other methods read. A missing column throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim DsetFld As DataSet
            DsetFld = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, DsetFld, DS, StrErrMsg)
            strScrID = DsetFld.Tables(0).Rows(0).Item("evScrId")
            strUsrID = DsetFld.Tables(0).Rows(0).Item("evUsrId")
            strLang = DsetFld.Tables(0).Rows(0).Item("evUsrBrwLang")

            strOPRTN = DsetFld.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = DsetFld.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = DsetFld.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = DsetFld.Tables(0).Rows(0).Item("evDateTime")

            ' The connection and transaction key is user plus screen plus date-time with spaces
            ' removed. For example, "U1", "S2" and "X Y" give "U1S2XY", so one user's simultaneous
            ' requests on the same screen at the same time share a key.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")

            StrOprBrId = DsetFld.Tables(0).Rows(0).Item("evBrId")
            ' The connection string comes from configuration rather than from the request.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception

            Throw

        End Try
    End Function
#End Region
#Region "Assign Value To Data Set"
    ''' <summary>
    ''' Adds ItmName as a string column to SAM_tBrMst and writes the same value into every row.
    ''' Adding a column name that already exists makes the add call throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim l As Integer
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For l = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(l).Item(ItmName) = ItmVal.ToString()
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
#Region "Get/Set AutoNumber"
    ''' <summary>
    ''' Reserves the next sequence number. It reads the next value, writes it back through
    ''' SetNextValue, and returns the value reported by the set call whenever that call reports
    ''' Changed other than "0".
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim DsetSeq As New DataSet
        Dim DSetSeqXML As DataSet
        Try
            DsetSeq = New DataSet
            DSetSeqXML = New DataSet
            Dim LsValue As String
            With objSeqGen
                DsetSeq = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                ' Both checks are needed: an empty result gives no table or no row, and in either
                ' case the method returns nothing.
                If DsetSeq.Tables.Count > 0 Then
                    If DsetSeq.Tables(0).Rows.Count > 0 Then
                        LsValue = DsetSeq.Tables(0).Rows(0).Item("Value")
                        DSetSeqXML = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, LsValue, strPurpose, "", strBrID))
                        ' A nonzero Changed flag is taken to mean the stored value moved between
                        ' the read and the write, so the value returned by the set call is used
                        ' instead of the one read.
                        If DSetSeqXML.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            LsValue = DSetSeqXML.Tables(0).Rows(0).Item("Value")
                        End If
                        Return (LsValue)
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "Return List Item XML"
    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It parses the request first so that strUnqID
    ''' is set for the lookup. The column-name and column-value collections passed to the lookup are
    ''' always empty.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim ColnColVal As New Collection
        Dim ColnColName As New Collection
        Dim strRes As String
        Dim DsRtnList As New DataSet()
        Try

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose

                Case "BSOPR"
                Case "CY"

            End Select
            objsys.FuncInitComp()
            DsRtnList = objsys.FnRtnListItem(strUnqID, strPurpose, ColnColName, ColnColVal)
            strRes = objTheDll.FnDSToXML(DsRtnList)
            FnRtnListItem = strRes

        Catch ex As Exception
            Throw
        Finally
            ' Only the local reference is dropped. The XML string has already been assigned to the
            ' function result.
            DsRtnList = Nothing
        End Try
    End Function
#End Region

#Region "Event Property "
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set

    End Property

#End Region
#Region "Event MenuId"
    ''' <summary>
    ''' Set by the caller before an upload. An empty value skips the parent pending record.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set

    End Property

#End Region
#Region "Event ParentXMl"
    ''' <summary>
    ''' Screen XML stored as the parent's pending record during upload. It is used only when
    ''' ParentMnuId is non-empty.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set

    End Property

#End Region

    ''' <summary>
    ''' Schema passed to every schema-based FuncGetXMLString call. It must be set before any public
    ''' method parses a request.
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
