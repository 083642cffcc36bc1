Namespace OM_SysAdmin
    ''' <summary>
    ''' Each public entry point first calls FnAssgnEvToStr to load the event header into the
    ''' instance fields. It then opens a connection keyed by strUnqID and closes it in Finally.
    ''' Because all of this state lives in fields, each call on one instance overwrites what the
    ''' previous call left there.
    ''' </summary>
    Public Class OM_EduCess

        ''' <summary>
        ''' Shared result pair: element 0 carries a status code, and FnSetToDB treats "-1" as
        ''' success; element 1 carries the reply XML. Dim StrRet(2) allocates three slots (0 to 2),
        ''' and only the first two are used here.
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
        ''' <summary>
        ''' Key for the connection and the transaction, rebuilt on every call in FnAssgnEvToStr.
        ''' Every Create/Begin/Commit/Rollback/Close call must pass this same value.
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
        ''' The initializer runs once per instance. FnSetToDB and FnCallFrmUIEvent append to the
        ''' current value with FuncAppendMessage instead of starting from an empty element.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Dim dsobj As New DataSet
        Dim ds As New DataSet
        Dim dssel As New DataSet
        Dim dsun As New DataSet

        Dim TxnFlag As Boolean

        Dim StrBrid As String 'Branch Id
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
        ''' Set through the ParentMnuId and ParentXML properties before FnCallFrmUIEvent. A
        ''' non-empty _ParentMnuId makes the upload path also queue the parent screen's XML held in
        ''' _ParentXML.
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

        Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objdal As New WELNONO.DAL_SysAdmin.DAL_EduCess
        Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objbl As New WELNONO.BL_SysAdmin.BL_EduCess
        Dim objadd As New DAL_Address
        Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim strreturn() As String

        Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip


        ''' <summary>
        ''' Only the "U" operation tag produces a result. It looks up the pending record by the
        ''' primary key sent in TBLCONTROLDEF and returns it as reply XML with status "-1". For any
        ''' other tag, the Select matches nothing and the function returns Nothing.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim dsTmpel As New DataSet
            Dim dsUnAuth As DataSet
            Dim ds As DataSet
            Dim i As Integer
            Dim strtmpMsgId As String
            Dim StrMsgId As String
            Dim strtmpoutxml As String()
            Try
                ' Must run first, because it fills strUnqID, strConn, strOPRTN, strLang, strMnuID
                ' and StrOprBrId, which every later line reads. ds is passed ByRef so that it
                ' comes back filled.
                FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
                ' The same request is parsed through two overloads: once against the screen schema
                ' into ColnEntVar, which FuncSetXMLString later uses to build the reply, and once
                ' into dsTmpel.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, dsTmpel, ds, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                ' The DataSet is serialized, and then escaped angle brackets are turned back into
                ' real ones. For example, a cell holding "&lt;R/&gt;" ends up as "<R/>" in
                ' strscreenxml.
                strscreenxml = objTheDll.FnDSToXML(ds)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                ' Reads the first row of SAM_tPurpose. If that table is missing, Tables returns
                ' Nothing and this line throws NullReferenceException. The value is the key passed
                ' to the pending-record calls together with the menu and branch ids.
                strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                Select Case strOPRTN
                    Case "U"
                        strPkid = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        ' The pending record comes back wrapped twice. Element 1 is XML whose
                        ' first table's first cell holds a second XML document, and that inner
                        ' document is the screen data passed into dsun.
                        strtmpoutxml = objuna.FnGETUnAuth(strUnqID, strPkid)
                        dsobj = objTheDll.FnXMLToDS(strtmpoutxml(1))
                        dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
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
        ''' Handles the authorizer's decision on a queued record. "A" approves it and "R" rejects
        ''' it. Both write header and detail rows through FnInsertHdrDetl inside one transaction and
        ''' append a process message. The result pair returns the insert status and the reply XML.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Dim dsTmpel As New DataSet
            Dim dsUnAuth As DataSet
            Dim i As Integer
            Dim ds As DataSet
            Dim StrMsgId As String
            Dim struntxml() As String
            Dim strtmpMsgId As String
            Dim strtmpoutxml As String()
            Dim StrDNarr, StrTotalom, StrTotDrAmt, StrSpName, StrTot_Amt, StrTotNum As String

            Try
                FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(XMLStr, dsTmpel, ds, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                strscreenxml = objTheDll.FnDSToXML(ds)
                strscreenxml = Replace(strscreenxml, "&gt;", ">")
                strscreenxml = Replace(strscreenxml, "&lt;", "<")

                strScrMVal = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")
                ' Totals and narration come from the same SAM_tPurpose row as the key. The
                ' implicit conversion from Object to String throws InvalidCastException if a cell
                ' is DBNull.
                StrTotNum = ds.Tables("SAM_tPurpose").Rows(0)("Totrows")
                StrTot_Amt = ds.Tables("SAM_tPurpose").Rows(0)("Totamt")
                StrTotDrAmt = ds.Tables("SAM_tPurpose").Rows(0)("TotDrAmt")
                StrDNarr = ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                Select Case strOPRTN
                    Case "A"
                        ' Both branches open the transaction on strUnqID at the ReadUnCommitted
                        ' level named by the enum.
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                        strtmpoutxml = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)

                        ' FnApprove reports its outcome in element 0. Only "1" goes on to write
                        ' rows; codes "2" to "5" just select a message. Any other code leaves
                        ' strtmpMsgId unassigned.
                        If strtmpoutxml(0) = "1" Then
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, StrDNarr, StrTotNum, StrTot_Amt, StrTotDrAmt, strOPRTN)
                            If StrRet(0) = "-1" Then
                                struntxml = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If

                            If StrRet(0) = "-1" Then
                                strtmpMsgId = "P003"
                            Else
                                strtmpMsgId = "V082"
                            End If
                        ElseIf strtmpoutxml(0) = "2" Then
                            strtmpMsgId = "P003"
                        ElseIf strtmpoutxml(0) = "3" Then
                            strtmpMsgId = "P009"
                        ElseIf strtmpoutxml(0) = "4" Then
                            strtmpMsgId = "P010"

                        ElseIf strtmpoutxml(0) = "5" Then
                            strtmpMsgId = "P007"
                        End If
                        ' Every path ends the transaction exactly once. Code "1" has already
                        ' committed or rolled back above, so only the other codes are committed
                        ' here. For example, a code of "3" commits and then reports P009.
                        If strtmpoutxml(0) <> "1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                        End If

                        ' The message text is looked up from the resource store in the user's
                        ' language (strLang), keyed by the chosen message id.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strtmpMsgId, "PROCESS", objTheDll.FNReadResource(strtmpMsgId, strLang, "MSG"))

                    Case "R"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                        ' The reject result in StrLclRet is not examined. Whether to commit
                        ' depends only on the StrRet(0) returned by the insert below, which
                        ' receives strOPRTN "R" so the data layer can tell a reject from an
                        ' approve.
                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, StrDNarr, StrTotNum, StrTot_Amt, StrTotDrAmt, strOPRTN)

                        ' The same message id is appended on both branches, so the caller can only
                        ' tell commit from rollback through StrRet(0).
                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                        End If
                End Select
                ' StrRet is a field. If neither "A" nor "R" ran, element 0 still holds whatever
                ' the last FnInsertHdrDetl call on this instance returned.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRet
            Catch ex As Exception
                ' Rolls back the open transaction, then Throw without an argument rethrows with
                ' the original stack trace. Finally still closes the connection afterwards.
                objDATxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Dispatches on the clicked control. "BTNBtnView" validates the screen and writes the
        ''' failing rows to the file at filnm. "BTNBtnUpload" queues the screen, and optionally its
        ''' parent, for authorization. For any other control name, the strreturn field is returned
        ''' unchanged from an earlier call.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
            Dim Ds As DataSet
            Dim dsTmpel As New DataSet
            Dim strtmpMsgId As String
            Dim dsvalid As DataSet
            Dim intLoop As Integer
            Dim stringlinestr As String
            Dim Totrows As Integer
            Dim strArr As String
            Dim sr As System.IO.StreamWriter
            Dim Arrstrline As String
            Try
                FnAssgnEvToStr(xmlstr, ColnEntVar, Ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(xmlstr, dsTmpel, Ds, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                strscreenxml = objTheDll.FnDSToXML(Ds)

                strScrMVal = Ds.Tables("SAM_tPurpose").Rows(0)("DPurpose")

                If ctrlname = "BTNBtnView" Then
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    ' A "-1" in element 0 means validation passed. Otherwise element 1 holds XML
                    ' whose first table lists the failing rows, with GLHeadId and RowNumber
                    ' columns.
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                    If strreturn(0) = "-1" Then
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                    Else


                        Dim fs As System.IO.FileStream = Nothing
                        ' The log file is deleted and re-created empty, so it contains only this
                        ' run's failures. The Using block disposes the handle from File.Create so
                        ' that AppendText can reopen the file below.
                        If System.IO.File.Exists(filnm) Then
                            System.IO.File.Delete(filnm)
                        End If
                        If Not System.IO.File.Exists(filnm) Then

                            fs = System.IO.File.Create(filnm)
                            Using fs
                            End Using
                        End If
                        dsvalid = objTheDll.FnXMLToDS(strreturn(1))

                        ' Totrows stays 0 when the table has no rows, so the loop below does
                        ' nothing and the message reports a count of 0.
                        If dsvalid.Tables(0).Rows.Count > 0 Then
                            Totrows = dsvalid.Tables(0).Rows.Count
                        End If

                        ' The row count is inserted as the parameter of the V002 resource text,
                        ' and the result becomes the start of the validation message.
                        Arrstrline = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(Totrows.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))

                        If System.IO.File.Exists(filnm) Then
                            ' Each failing row is added both to the message and to the file, and
                            ' the file is opened and closed once per row. "\n" is a literal
                            ' backslash followed by n, not a line break, so two rows give
                            ' "...\nGLHeadID:A|Row Number:3\nGLHeadID:B|Row Number:7".
                            For intLoop = 0 To Totrows - 1
                                Arrstrline = Arrstrline + "\n" + "GLHeadID:" + dsvalid.Tables(0).Rows(intLoop)("GLHeadId") + "|" + "Row Number:" + dsvalid.Tables(0).Rows(intLoop)("RowNumber")
                                stringlinestr = "GLHeadId:" + dsvalid.Tables(0).Rows(intLoop)("GLHeadId") + "|" + "Row Number:" + dsvalid.Tables(0).Rows(intLoop)("RowNumber")
                                sr = System.IO.File.AppendText(filnm)
                                sr.WriteLine(stringlinestr)
                                sr.Close()
                            Next
                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", Arrstrline)
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
                    End If
                End If
                If ctrlname = "BTNBtnUpload" Then
                    StrDispFld = ""
                    If Not _ParentMnuId = "" Then
                        ' When a parent menu is set and the fetch returns "0", the parent's XML is
                        ' queued first, and the child is queued only if that insert returns "-1".
                        ' Any other fetch result queues the child alone.
                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        If strreturn(0) = "0" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                If Not strreturn(0) = "-1" Then
                                    strtmpMsgId = "0"
                                End If
                            Else
                                strtmpMsgId = "0"
                            End If
                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If Not strreturn(0) = "-1" Then
                                strtmpMsgId = "0"
                            End If
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If Not strreturn(0) = "-1" Then
                            strtmpMsgId = "0"

                        End If
                    End If
                    ' Element 1 is replaced with the reply XML. Element 0 keeps the status from
                    ' the last unauthorized-queue call in the branch that ran.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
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
        ''' Opens no connection and does not call FnAssgnEvToStr. It only parses the request against
        ''' ScrXmlSchema into a DataSet named "DETAIL" and echoes it back with status "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsUIvars As New DataSet
                Dim DsOfList As New DataSet
                Dim DsOfValues As New DataSet
                Dim strRetArr(2) As String
                dsUIvars.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsUIvars, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strxml, DsOfValues, dsUIvars, StrErrMsg)
                strRetArr(0) = "-1"
                strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsUIvars, StrErrMsg)
                Return strRetArr
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads the next sequence value for the purpose and branch without advancing it. If the
        ''' returned table has no rows, the function returns Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsSeqnoXML As New DataSet
                Dim ds As New DataSet
                Dim StrVal As String
                With objSeqGen

                    dsSeqnoXML = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsSeqnoXML.Tables(0).Rows.Count > 0 Then
                        StrVal = dsSeqnoXML.Tables(0).Rows(0).Item("Value")
                        Return StrVal
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Reads the first row of the first table of the event header. If any ev* column is
        ''' missing, the call throws, and the caller's Finally then closes whatever key strUnqID
        ''' held before this call.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                Dim justDs As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, justDs, DS, StrErrMsg)
                strScrID = justDs.Tables(0).Rows(0)("evScrId")
                strUsrID = justDs.Tables(0).Rows(0)("evUsrId")
                strLang = justDs.Tables(0).Rows(0)("evUsrBrwLang")
                strOPRTN = justDs.Tables(0).Rows(0)("evOprtnTag")
                strMnuID = justDs.Tables(0).Rows(0)("evMnuId")
                strbusnsdt = justDs.Tables(0).Rows(0)("evBusnsDt")
                strDtTime = justDs.Tables(0).Rows(0)("evDateTime")
                ' The key is the user, screen and timestamp joined together with all spaces
                ' removed. For example, "U1", "S2" and "T 9" give "U1S2T9".
                strUnqID = strUsrID & strScrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                StrOprBrId = justDs.Tables(0).Rows(0)("evBrId")
                strConn = objBConfg.GetCnStr
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds ItmName as a string column to SAM_tBrMst and sets ItmVal in each row. Calling it
        ''' twice with the same name throws DuplicateNameException from Columns.Add.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim i As Integer
            Try
                DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tBrMst").Rows(i)(ItmName) = ItmVal.ToString()
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads the next sequence value and then submits it back through SetNextValue. If the
        ''' response's Changed flag is anything other than "0", the value the generator returned is
        ''' used instead. If either DataSet is empty, the function returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsSeqnoXML As New DataSet
                Dim dsTempXML As New DataSet
                Dim StrVal As String
                With objSeqGen
                    dsSeqnoXML = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsSeqnoXML.Tables.Count > 0 Then
                        If dsSeqnoXML.Tables(0).Rows.Count > 0 Then
                            StrVal = dsSeqnoXML.Tables(0).Rows(0).Item("Value")
                            'Call Set method
                            dsTempXML = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, StrVal, strPurpose, "", strBrID))
                            ' For example, if "105" is read and the response has Changed "1" with
                            ' Value "106", the function returns "106".
                            If dsTempXML.Tables(0).Rows(0).Item("Changed") <> "0" Then StrVal = dsTempXML.Tables(0).Rows(0).Item("Value")
                            Return StrVal
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Parses the header into the class-level ds, not a local one. It then asks the system
        ''' layer for the list for strPurpose and returns that list serialized as XML.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim ColnEntTbl As New Collection
            Dim ColnValTbl As New Collection
            Dim DsList As New DataSet
            Dim StrlLst As String
            Try
                Try
                    FnAssgnEvToStr(strxml, ColnEntVar, ds)
                    objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                    Select Case strPurpose
                        Case "BSOPR"
                        Case "CY"
                    End Select
                    ' FuncInitComp is called on every request, before FnRtnListItem is called on
                    ' the same object.
                    objsys.FuncInitComp()
                    DsList = objsys.FnRtnListItem(strUnqID, strPurpose, ColnValTbl, ColnEntTbl)
                    StrlLst = objTheDll.FnDSToXML(DsList)
                    Return StrlLst
                Catch ex As Exception
                    Throw
                End Try
            Finally
                DsList = Nothing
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
        ''' Must be set before any entry point is called, since every FuncGetXMLString call that
        ''' fills ColnEntVar reads this schema.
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
