Namespace OM_SysAdmin
Public Class OM_SweepInOut


#Region " Object And Variable Decalration Part "

    ''' <summary>
    ''' Shared result array used by the fetch and approval paths: element 0 carries the status ("-1"
    ''' after a successful fetch or data-layer insert) and element 1 the rebuilt screen XML.
    ''' FnSetToDB may replace the whole array with the one returned by objdal.FnInsertHdrDetl.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim strXML As String
    ''' <summary>
    ''' strScrID, strUsrID, strLang, strOPRTN, strMnuID, strbusnsdt, strDtTime, strUnqID, StrOprBrId
    ''' and strConn are all filled by FnAssgnEvToStr from the event row of the incoming XML. The
    ''' entry points that use them call it first.
    ''' </summary>
    Dim strScrID As String
    Dim strUsrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Key passed to every connection, transaction and pending-entry call. It is built as user ID,
    ''' screen ID and event date-time joined, with spaces removed.
    ''' </summary>
    Dim strUnqID As String
    Dim strPkid As String
    Dim StrMsgId As String
    Dim strDtTime As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Passed ByRef to the XML message helper, both when parsing input and when rebuilding the
    ''' output XML.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Schema text set through ScrXmlSchema and handed to FuncGetXMLString whenever screen XML is
    ''' parsed with ColnEntVar.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Accumulated message XML. FuncAppendMessage returns an extended copy, and FuncSetXMLString
    ''' embeds it in the returned screen XML. No method here resets it, so messages appended in one
    ''' call stay in the string for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

    Dim dsobj As DataSet = New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet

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


    ''' <summary>
    ''' When non-empty, the upload branch queues the parent screen's XML under this menu ID before
    ''' queuing this screen.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

    ''' <summary>
    ''' Branch taken from evBrId. It is the branch key in every pending-entry call.
    ''' </summary>
    Dim StrOprBrId As String
    Dim StrDispFld As String

    Private dsStat As New DataSet
    Private StrRetLcl(2) As String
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

#Region "Service Object Declaration"
    ''' <summary>
    ''' objXMLMsg parses and rebuilds screen XML, and objTheDll converts between XML and DataSets
    ''' and reads message resources. objDATxn owns the connection and transaction keyed by strUnqID.
    ''' objuna's methods fetch, insert, approve, reject and delete entries keyed by menu, purpose
    ''' and branch, and objdal runs the sweep checks and the header/detail insert.
    ''' </summary>
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New WELNONO.DAL_SysAdmin.DAL_SweepInOut
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New WELNONO.BL_SysAdmin.BL_SweepInOut
    Dim objadd As New DAL_Address
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Used only by FnCallFrmUIEvent. strreturn holds the first check's result and is then reused
    ''' for queue-insert results; strreturn1 holds the second check's result.
    ''' </summary>
    Dim strreturn() As String
    Dim strreturn1() As String
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip

#End Region

#Region " Functions Part "
    ''' <summary>
    ''' For operation "U", this rebuilds the screen from the stored pending copy rather than from
    ''' the posted values. It reads the record ID from TBLCONTROLDEF, fetches the queued XML, and
    ''' returns "-1" in element 0 with that XML in element 1.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StringXml As String
        Dim Ds As DataSet
        Dim DsCust As New DataSet
        Dim dsBrControl As DataSet
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, Ds)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, DsCust, Ds, StrErrMsg)
            ' The connection is opened under strUnqID and closed under the same key in Finally, so
            ' strUnqID must not change in between.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' Serialising the parsed DataSet and turning escaped angle brackets back into markup
            ' makes XML held as text inside field values appear as real elements again.
            strscreenxml = objTheDll.FnDSToXML(Ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            ' DPurpose of the first SAM_tPurpose row is the purpose key for the pending-entry
            ' lookups. A missing table or row raises an exception.
            strScrMVal = Ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case strOPRTN
                Case "U"
                    strPkid = Ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim strUnApprv() As String
                    strUnApprv = objuna.FnGETUnAuth(strUnqID, strPkid)
                    ' The stored result is XML whose first cell is itself XML, hence the two
                    ' FnXMLToDS calls. The outer parse yields that cell, and the inner parse
                    ' yields the screen data in dsun.
                    dsobj = objTheDll.FnXMLToDS(strUnApprv(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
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
    ''' Approves ("A") or rejects ("R") the pending sweep entry inside one ReadCommitted
    ''' transaction. In both cases it writes the header/detail totals through objdal, then returns
    ''' the status with the rebuilt screen XML and an appended process message.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim Ds As DataSet
        Dim DsInput As New DataSet
        Dim StrRes() As String
        Dim strErrCode As String

        Try

            FnAssgnEvToStr(XMLStr, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, DsInput, Ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(Ds)
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            Dim strHdrSelRetValue As String
            Dim strReturn() As String
            Dim strEntPurpose As String
            Dim strDetlSelRetValue As String
            Dim strfinalSelRetValue As String

            strScrMVal = Ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            ' The totals come from the first SAM_tPurpose row. Totrows, Totamt and TotDrAmt feed
            ' the insert as the final, detail and header values, and strEntPurpose repeats
            ' DPurpose.
            strfinalSelRetValue = Ds.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
            strDetlSelRetValue = Ds.Tables("SAM_tPurpose").Rows(0).Item("Totamt")
            strHdrSelRetValue = Ds.Tables("SAM_tPurpose").Rows(0).Item("TotDrAmt")
            strEntPurpose = Ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case strOPRTN
                Case "A"
                    ' The transaction begins before the approval call, so the approval, the insert
                    ' and the queue deletion commit or roll back together.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ' The approval status drives everything below. "1" proceeds to the insert,
                    ' while "2" to "5" map directly to P003, P009, P010 and P007.
                    strReturn = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    StrRet(0) = strReturn(0)
                    If strReturn(0) = "1" Then
                        ' The data layer's array replaces StrRet; "-1" in element 0 means the
                        ' insert succeeded.
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, strEntPurpose, strfinalSelRetValue, strDetlSelRetValue, strHdrSelRetValue, strOPRTN)
                        If StrRet(0) = "-1" Then
                            ' On success, the queued entry is deleted inside the same transaction
                            ' before the commit.
                            StrRes = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        ' For example, an insert status of "-1" gives P003, and any other status
                        ' gives V082.
                        If StrRet(0) = "-1" Then
                            strErrCode = "P003"

                        Else
                            strErrCode = "V082"
                        End If
                    ElseIf strReturn(0) = "2" Then
                        strErrCode = "P003"
                    ElseIf strReturn(0) = "3" Then
                        strErrCode = "P009"
                    ElseIf strReturn(0) = "4" Then
                        strErrCode = "P010"
                    ElseIf strReturn(0) = "5" Then
                        strErrCode = "P007"
                    End If
                    ' Statuses other than "1" never reach the insert, so whatever the approval
                    ' step wrote is committed here.
                    If strReturn(0) <> "1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' The message text is read from resources by code and user language and
                    ' appended to StrErrMsg.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTheDll.FNReadResource(strErrCode, strLang, "MSG"), "")
                Case "R"
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ' The rejection result goes to StrLclRet. Commit or rollback is decided only
                    ' by the insert status: P004 on "-1", V082 otherwise.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, strEntPurpose, strfinalSelRetValue, strDetlSelRetValue, strHdrSelRetValue, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If

            End Select
            ' Element 1 is always replaced with XML built from the posted DataSet plus the
            ' accumulated messages; element 0 keeps the status set above.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            ' Any exception rolls back the open transaction before rethrowing, and Finally still
            ' closes the connection.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' BTNBtnView runs the two data-layer checks and, when rows are flagged, writes their GL head
    ''' and row numbers to file filnm and returns them in a V002 validation message. BTNBtnUpload
    ''' queues the screen for approval, and optionally the parent screen first, in one transaction.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strret As String
            Dim strmsg As String
            Dim Ds As DataSet
            Dim DsInput As New DataSet

            FnAssgnEvToStr(xmlstr, ColnEntVar, Ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(xmlstr, DsInput, Ds, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(Ds)
            ' Only the View branch unescapes the angle brackets, so the Upload branch queues the
            ' XML as serialised.
            strScrMVal = Ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Select Case ctrlname
                Case "BTNBtnView"
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                    strreturn1 = objdal.FnValidationData(strscreenxml, strUnqID)
                    ' If the first check does not return "-1", its array is returned as the data
                    ' layer gave it. A second "-1" rebuilds the screen XML with no new message.
                    If strreturn(0) = "-1" Then
                        If strreturn1(0) = "-1" Then
                            strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                        Else
                            Dim strAttachMent As String
                            Dim fs As System.IO.FileStream = Nothing
                            Dim s As String
                            ' Delete the file if it exists.
                            If System.IO.File.Exists(filnm) Then
                                Dim strmsg1 As String
                                System.IO.File.Delete(filnm)
                            End If
                            If Not System.IO.File.Exists(filnm) Then
                                fs = System.IO.File.Create(filnm)
                                Using fs
                                End Using
                            End If
                            Dim dsval As DataSet
                            Dim Cnt As Integer
                            ' The flagged rows are read from element 1 of strreturn. When there
                            ' are none, Cnt stays 0, the message reports 0, and the loop is
                            ' skipped.
                            dsval = objTheDll.FnXMLToDS(strreturn(1), "")
                            If dsval.Tables(0).Rows.Count > 0 Then
                                Cnt = dsval.Tables(0).Rows.Count
                            End If
                            ' FnAssgnMsgParam places the row count into the V002 resource text.
                            strAttachMent = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(Cnt.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                            If System.IO.File.Exists(filnm) Then
                                ' With two flagged rows, the message gains two "GLHeadID:…|Row
                                ' Number:…" segments and the file gains two lines. The "\n" is the
                                ' two literal characters backslash and n, since VB strings have no
                                ' escapes; the file uses WriteLine instead.
                                For i As Integer = 0 To Cnt - 1 Step 1
                                    strAttachMent = strAttachMent + "\n" + "GLHeadID:" + dsval.Tables(0).Rows(i).Item("GLHeadId") + "|" + "Row Number:" + dsval.Tables(0).Rows(i).Item("RowNumber")
                                    Dim strData As String
                                    strData = "GLHeadId:" + dsval.Tables(0).Rows(i).Item("GLHeadId") + "|" + "Row Number:" + dsval.Tables(0).Rows(i).Item("RowNumber")
                                    Dim wr As System.IO.StreamWriter
                                    ' Each row opens, appends to and closes its own writer, so the
                                    ' file is not held open across iterations.
                                    wr = System.IO.File.AppendText(filnm)
                                    wr.WriteLine(strData)
                                    wr.Close()
                                Next
                            End If
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strAttachMent, "")
                            strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                        End If

                    End If
                Case "BTNBtnUpload"

                    ' The display field is cleared so every queue insert here passes an empty
                    ' display value.
                    StrDispFld = ""
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' With a parent menu set, FnFetchFrmUnAuth returning "0" means the parent has
                    ' no pending entry, so the parent's XML is queued first and then this screen.
                    ' Any other result queues only this screen.
                    If Not (_ParentMnuId = "") Then
                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        If strreturn(0) = "0" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                If strreturn(0) <> "-1" Then
                                    ' strret "0" marks failure; it is set whenever a queue insert
                                    ' does not return "-1".
                                    strret = "0"
                                End If
                            Else
                                strret = "0"
                            End If
                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                strret = "0"
                            End If
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            strret = "0"
                        End If
                    End If
                    ' Example: the parent insert returns "-1" but the screen insert returns "2",
                    ' so strret is "0" and the rollback also removes the parent entry.
                    If strret = "0" Then
                        objDATxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' Element 0 keeps the last insert status, and element 1 is replaced with the
                    ' rebuilt screen XML.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
            End Select
            Return strreturn
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function

#End Region

#Region " Procedures Part "

    ''' <summary>
    ''' Parses the incoming XML into DsParam (named DETAIL) and returns it rebuilt with "-1". It
    ''' neither calls FnAssgnEvToStr nor opens a connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsParam As DataSet = New DataSet
            Dim Dsrslt As DataSet = New DataSet
            Dim ds As DataSet = New DataSet
            Dim strReturn(2) As String
            DsParam.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DsParam, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, Dsrslt, DsParam, StrErrMsg)

            strReturn(0) = "-1"
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsParam, StrErrMsg)

            Return strReturn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch without setting it. It returns the
    ''' first row's Value, or Nothing when the result has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim sRes As String
        Dim dsValue As DataSet
        Dim dsRes As DataSet
        Dim sVal As String

        Try
            dsValue = New DataSet
            dsRes = New DataSet
            With objSeqGen
                dsValue = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsValue.Tables(0).Rows.Count > 0 Then
                    sRes = dsValue.Tables(0).Rows(0).Item("Value")
                    Return sRes
                Else
                    Exit Try
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Reads the first row of the first table of the parsed XML into the event fields. Example:
    ''' user "AB", screen "SC9" and time "12 30" give strUnqID "ABSC91230".
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim ds1 As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
            strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
            strLang = ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = ds1.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = ds1.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = ds1.Tables(0).Rows(0).Item("evBrId")
            ' The connection string is read from configuration on every call.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to SAM_tBrMst and writes ItmVal into it for row indexes 0 up to the row
    ''' count of the first table. A column name already present makes Columns.Add throw, which is
    ''' rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, System.Type.GetType("System.String"))
            For iCntr As Integer = 0 To DSet.Tables(0).Rows.Count - 1 Step 1
                DSet.Tables("SAM_tBrMst").Rows(iCntr).Item(ItmName) = ItmVal.ToString()
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value, then passes it to SetNextValue. If the response's Changed is not "0",
    ''' the Value returned there is used instead; for example, read "105" with Changed "1" and Value
    ''' "106" returns "106". It returns Nothing when there is no table or row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim sRes As String
        Dim dsValue As DataSet
        Dim dsRes As DataSet
        Dim sVal As String

        Try
            dsValue = New DataSet
            dsRes = New DataSet
            With objSeqGen
                dsValue = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsValue.Tables.Count > 0 Then
                    If dsValue.Tables(0).Rows.Count > 0 Then
                        sRes = dsValue.Tables(0).Rows(0).Item("Value")
                        dsRes = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, sRes, strPurpose, "", strBrID), "")
                        If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            sRes = dsRes.Tables(0).Rows(0).Item("Value")
                        End If
                        Return sRes
                    Else
                        Exit Try
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Both Select Case branches are empty, so every purpose reaches the same list call with two
    ''' empty collections; the result is returned as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim Ds_Rs As New DataSet
        Dim strCmbQry As String
        Dim colItm As New Collection
        Dim colPrd As New Collection


        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select

            ' FuncInitComp is called on objsys before the list query.
            objsys.FuncInitComp()
            Ds_Rs = objsys.FnRtnListItem(strUnqID, strPurpose, colPrd, colItm)
            strCmbQry = objTheDll.FnDSToXML(Ds_Rs)
            Return strCmbQry
        Catch ex As Exception
            Throw
        Finally
            ' This clears only the local reference; the XML string has already been produced.
            Ds_Rs = Nothing
        End Try
    End Function
#End Region

#Region "Data Variables Property Part"

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' Set before a BTNBtnUpload event to queue a parent screen first. Left empty, or Nothing,
    ''' which VB compares equal to "", only this screen is queued.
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
    ''' XML that the upload branch queues under ParentMnuId.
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
    ''' Schema used by every parse that fills ColnEntVar, so it should be set before any public
    ''' entry point is called.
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


#End Region

End Class
End Namespace
