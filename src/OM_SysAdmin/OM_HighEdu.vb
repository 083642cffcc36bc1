Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Xml
Imports WELNONO.DAL_SysAdmin
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_SysAdmin
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports System.IO


Namespace OM_SysAdmin
''' <summary>
''' Handles one screen's events. Each public entry point parses the incoming event XML into the
''' instance fields through FnAssgnEvToStr, opens a connection keyed by strUnqID, works against the
''' unauthorized-record store or the DAL, and closes that connection in Finally. Because all state
''' lives in fields, calls on one instance share StrErrMsg, StrRet, strreturn and the parsed event
''' values.
''' </summary>
Public Class OM_HighEdu
    ''' <summary>
    ''' StrRet and the other result arrays hold index 0 as a status code, with "-1" treated as
    ''' success throughout this class, and index 1 as the XML reply; a VB bound of (2) gives three
    ''' slots.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID, strUsrID As String
    Dim strOPRTN, strMnuID, StringXml, strScrMVal As String
    Dim strTblName, strConn, strUnqID, strPkid, StrMsgId, strDtTime, strscreenxml As String
    Dim ColnEntVar() As Collection, _ScrXmlSchema, _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element and every method appends to it through FuncAppendMessage;
    ''' nothing here resets it, so messages from earlier calls on the same instance stay in it.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As New DataSet
    Dim ds, dssel, dsun As New DataSet
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim str(2) As String
    Dim StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per As String
    Dim strOptionType, StrCusId As String
    Dim strLang, strbusnsdt As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim StrOprBrId, StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2), Ret(2) As String
    Dim dsDesc As New DataSet
    Dim StrCommitFld As String
    Dim dsRtn, dsDes As New DataSet
    Dim StrEdit, StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String
    Dim objBSyGen As New clsWELNONOGEN
    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_HighEdu
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_HighEdu
    Dim objadd As New DAL_Address
    Dim objsys As New clsWELNONO
    Dim strreturn() As String
    Dim objTTDepr As New StrManip

    ''' <summary>
    ''' Only operation "U" is handled: the pending record keyed by HDU_PK_ID is fetched from the
    ''' unauth store and returned with status "-1"; for any other strOPRTN the function ends without
    ''' assigning a result, so it returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsTemp As New DataSet
        Dim StrLng As String
        Try
            ' Must run first because it fills strUnqID, strConn, strOPRTN, strLang and StrOprBrId,
            ' which every later call depends on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(XMLStr, dsTemp, ds, StrErrMsg)
            ' The connection is registered under strUnqID; the Finally block closes it whether the
            ' body returns, exits early, or throws.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            strscreenxml = objTheDll.FnDSToXML(ds)
            ' Unescapes angle brackets in the generated XML, so a value serialised as "&lt;B&gt;"
            ' becomes "<B>".
            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")

            ' The first row's DPurpose value becomes strScrMVal, the key used for all unauth-store
            ' calls; an empty SAM_tPurpose table makes this line throw.
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN

                Case Is = "U"

                    strPkid = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    str = objuna.FnGETUnAuth(strUnqID, strPkid) 'Checking whether record is already in unauth table
                    ' The unauth result is XML wrapped twice: str(1) parses to a table whose first
                    ' cell holds the stored screen XML, which the next line parses again into
                    ' dsun.
                    dsobj = objTheDll.FnXMLToDS(str(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                    ' ColnEntVar is handed to the record-status call before FuncSetXMLString
                    ' serialises it with dsun, so the reply carries whatever entries that call
                    ' sets.
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    FnFetchFrmDB = StrRet
                    Exit Function

            End Select
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles approve ("A") and reject ("R") under a ReadCommitted transaction and returns StrRet
    ''' with the XML reply in index 1.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Dim dsTemp As New DataSet
        Dim str() As String
        Dim StrDelRet() As String
        Dim StrLng As String
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, ds) 'Assigning event properties to the variables.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema) 'Reading values into var array
            objXMLMsg.FuncGetXMLString(XMLStr, dsTemp, ds, StrErrMsg) 'Reading into temp dataset
            objDATxn.FuncCreateConnection(strUnqID, strConn) 'Creating connection object

            strscreenxml = objTheDll.FnDSToXML(ds) 'Converting dataset to strXML
            strscreenxml = Replace(strscreenxml, "&gt;", ">") 'We need to replace those special characters 
            strscreenxml = Replace(strscreenxml, "&lt;", "<") '(<,>) into corresponding characters 
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")
            Dim TotChrgRws As String
            Dim TotChrgAmt, TotDrchrgAmt As String
            Dim StrGLDesc As String
            ' The totals are read from the first row as strings and passed unchanged to
            ' FnInsertHdrDetl; StrGLDesc is the same DPurpose value as strScrMVal.
            TotChrgRws = ds.Tables("SAM_tPurpose").Rows(0).Item("Totrows")
            TotChrgAmt = ds.Tables("SAM_tPurpose").Rows(0).Item("Totamt")
            TotDrchrgAmt = ds.Tables("SAM_tPurpose").Rows(0).Item("TotDrAmt")
            StrGLDesc = ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")

            Select Case strOPRTN
                Case Is = "A"

                    ' The transaction is opened before FnApprove so that the approval, the
                    ' header/detail insert and the unauth delete commit or roll back as one unit.
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    str = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)  '' Approving the record in unauth and setting the record status

                    ' Code "1" is the only approval result that writes header/detail data; codes
                    ' "2" to "5" map to P003, P009, P010 and P007, and any other code leaves
                    ' StrMsgId at whatever value the field already holds.
                    If str(0) = "1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, StrGLDesc, TotChrgRws, TotChrgAmt, TotDrchrgAmt, strOPRTN)
                        ' FnInsertHdrDetl returns "-1" on success, and only then is the unauth
                        ' entry deleted and everything committed; any other value rolls back,
                        ' undoing the approval as well.
                        If StrRet(0) = "-1" Then
                            StrDelRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID) ''
                            TxnFlag = False
                        End If
                        ' The message is chosen after the transaction has ended: P003 on a
                        ' successful insert, V082 otherwise.
                        If StrRet(0) = "-1" Then
                            StrMsgId = "P003"
                        Else
                            StrMsgId = "V082"

                        End If
                    ElseIf str(0) = "2" Then
                        StrMsgId = "P003"
                    ElseIf str(0) = "3" Then
                        StrMsgId = "P009"
                    ElseIf str(0) = "4" Then
                        StrMsgId = "P010"
                    ElseIf str(0) = "5" Then
                        StrMsgId = "P007"
                    End If
                    ' For approval codes other than "1" the branch above never ends the
                    ' transaction, so it is committed here; for example, code "3" commits and
                    ' reports P009.
                    If str(0) <> "1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objTheDll.FNReadResource(StrMsgId, strLang, "MSG"), "")
                ' A reject runs FnReject, then FnInsertHdrDetl with strOPRTN "R", and commits both
                ' only when the insert returns "-1"; StrLclRet is not checked before the insert.
                Case Is = "R"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId) 'Record(s) is(are) rejected in unauth
                    StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, strbusnsdt, StrGLDesc, TotChrgRws, TotChrgAmt, TotDrchrgAmt, strOPRTN)
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If
            End Select

            ' For "A" and "R", StrRet(0) comes from FnInsertHdrDetl; for any other operation
            ' StrRet keeps the contents the field already had.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg) 'Setting Message in XMLFormat.
            FnSetToDB = StrRet
        Catch ex As Exception
            ' Ends any transaction begun above before rethrowing; the connection itself is closed
            ' in Finally.
            objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Dispatches on ctrlname. View validates the screen and logs failing rows to filnm, and Upload
    ''' queues the screen XML in the unauth store. The result is the strreturn field.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False)
        Dim strln, wrtln As String
        Dim ds, dsEvnt As New DataSet
        Dim dtsValid As DataSet
        Dim ln As Integer
        Dim rws As Integer
        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds) 'Assigning event properties to the variables.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema) 'Reading values into var array
            objXMLMsg.FuncGetXMLString(xmlstr, dsEvnt, ds, StrErrMsg) 'Reading into temp dataset
            objDATxn.FuncCreateConnection(strUnqID, strConn) 'Creating connection object
            strscreenxml = objTheDll.FnDSToXML(ds) 'Converting dataset to strXML
            ' strScrMVal has to be set here because the Upload branch uses it as the unauth key.
            strScrMVal = ds.Tables("SAM_tPurpose").Rows(0).Item("DPurpose")


            Select Case ctrlname 'Depending on eventnames the case statement will be executed and
                'functions which are to be performed at different events will be listed under the respective case.

                Case Is = "BTNBtnView"
                    'Modifications for Internal only
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    ' A "-1" from FnValidationchk means there is nothing to report and the reply
                    ' is the plain screen XML; otherwise strreturn(1) is XML with GLHeadId and
                    ' RowNumber for each failing row.
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)
                    If strreturn(0) = "-1" Then
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Else
                        Dim bvFile As FileStream = Nothing
                        Dim strerrstr As String
                        ' Deleting and then recreating filnm gives every view a fresh, empty log;
                        ' the Using block disposes the new handle at once so that AppendText below
                        ' can open the file.
                        If System.IO.File.Exists(filnm) Then
                            System.IO.File.Delete(filnm)
                        End If
                        If Not System.IO.File.Exists(filnm) Then
                            bvFile = System.IO.File.Create(filnm)
                            Using (bvFile)

                            End Using
                        End If

                        Dim Ret_DS As DataSet
                        Ret_DS = objTheDll.FnXMLToDS(strreturn(1), "")
                        Dim totrws As Integer
                        ' totrws stays 0 when there are no rows, so the loop below does not run
                        ' and only the count message is sent.
                        If Ret_DS.Tables(0).Rows.Count > 0 Then
                            totrws = Ret_DS.Tables(0).Rows.Count
                        End If
                        Dim ctr As Integer
                        Dim lcl, dd As String
                        dd = objTTDepr.FNReadResource("V002", strLang, "MSG")
                        ' The row count fills the V002 message parameter, and each row is then
                        ' appended after a literal backslash-n; in VB "\n" is two characters, not
                        ' a line break. For two rows the result is the message, then
                        ' "\nGLHeadID:x|Row Number:y" twice.
                        lcl = clsXMLMessage.FnAssgnMsgParam(totrws.ToString, dd)
                        If System.IO.File.Exists(filnm) Then
                            For ctr = 0 To totrws - 1
                                lcl = lcl & "\n" & "GLHeadID:" & Ret_DS.Tables(0).Rows(ctr).Item("GLHeadId") & "|" & "Row Number:" & Ret_DS.Tables(0).Rows(ctr).Item("RowNumber")
                                strerrstr = "GLHeadId:" & Ret_DS.Tables(0).Rows(ctr).Item("GLHeadId") & "|" & "Row Number:" & Ret_DS.Tables(0).Rows(ctr).Item("RowNumber")
                                ' The file is opened, written and closed once per row, so it ends
                                ' with exactly one line per failing row.
                                Dim dx As StreamWriter = System.IO.File.AppendText(filnm)
                                dx.WriteLine(strerrstr)
                                dx.Close()
                            Next
                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", lcl, "")
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    End If


                ' With a parent menu set, the parent entry is looked up first; if it is absent
                ' ("0"), the parent XML is inserted before this screen's XML, and if it exists,
                ' only this screen's XML is inserted.
                Case Is = "BTNBtnUpload"


                    ' A blank display field is passed to every insert below.
                    StrDispFld = ""
                    If _ParentMnuId <> "" Then
                        strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                        If strreturn(0) = "0" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                            If strreturn(0) = "-1" Then
                                strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                If strreturn(0) <> "-1" Then
                                    strln = "0"
                                End If
                            Else
                                strln = "0"
                            End If
                        Else
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                strln = "0"
                            End If
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            strln = "0"
                        End If
                    End If
                    ' The reply is built from ds and the accumulated messages whatever the insert
                    ' returned; strreturn(0) keeps the status of the last unauth call.
                    strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            End Select
            ' For a ctrlname matching neither case, strreturn holds whatever an earlier call on
            ' this instance left in the field.
            FnCallFrmUIEvent = strreturn
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

    End Function


    ''' <summary>
    ''' Does not call FnAssgnEvToStr or open a connection; it only echoes the parsed values back
    ''' under a dataset named DETAIL, with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ds, dsinit, dsTemp As New DataSet
        Dim str(2) As String
        Try
            ds.DataSetName = "DETAIL" 'Naming the DataSet name as Detail, to give that name in XML string generation.
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema) 'Reading values into var array 
            objXMLMsg.FuncGetXMLString(strxml, dsTemp, ds, StrErrMsg) 'Reading into temp dataset
            str(0) = "-1"   'Setting the message block with values. 
            str(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            FnInitPage = str 'Returning the string

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value without calling SetNextValue, so the value is not consumed; if
    ''' the result has no rows the function returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsid, dstid As DataSet
        Dim StrLclTranId As String
        Try
            dsid = New DataSet
            dstid = New DataSet

            With objSeqGen
                dsid = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "") 'Getting the next value of the Seq. id
                If dsid.Tables(0).Rows.Count > 0 Then 'If a value exists
                    StrLclTranId = dsid.Tables(0).Rows(0).Item("Value") 'Assigning the value to a string var.
                    FnGetAutoNum = StrLclTranId 'Returning the value
                    Exit Function
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the first row of the event table into the shared fields. For example, user "U1",
    ''' screen "S5" and time "01 02" join to "U1S501 02", and removing spaces gives the key
    ''' "U1S50102".
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), ByRef DS As DataSet)
        Dim StrBrchXml As String
        Try
            Dim dsEvnt As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, dsEvnt, DS, StrErrMsg) 'Geting the values of required variables for page read event.
            strScrID = dsEvnt.Tables(0).Rows(0).Item("evScrId") 'Screen number
            strUsrID = dsEvnt.Tables(0).Rows(0).Item("evUsrId") 'User ID
            strLang = dsEvnt.Tables(0).Rows(0).Item("evUsrBrwLang") 'Browser language
            strOPRTN = dsEvnt.Tables(0).Rows(0).Item("evOprtnTag") 'Operation
            strMnuID = dsEvnt.Tables(0).Rows(0).Item("evMnuId") 'Menu ID
            strbusnsdt = dsEvnt.Tables(0).Rows(0).Item("evBusnsDt") 'Business date
            strDtTime = dsEvnt.Tables(0).Rows(0).Item("evDateTime") 'Date & Time
            strUnqID = strUsrID & strScrID & strDtTime  'To Generate unique transaction id to sequence screens data records.
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsEvnt.Tables(0).Rows(0).Item("evBrId") 'Login Branch

            ' The connection string is read from configuration on every event rather than cached.
            strConn = objBConfg.GetCnStr()

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to SAM_tBrMst and writes ItmVal into every row. The loop
    ''' bound counts Tables(0), so the counts match only when SAM_tBrMst is the first table, and
    ''' adding a column name that already exists throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For count As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(count).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Reads the next sequence value and then reserves it with SetNextValue; if the store reports
    ''' Changed other than "0", the Value it returns replaces the one read. With no table or no rows
    ''' the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsid, dstid As DataSet
        Dim StrLclTranId As String
        Try
            dsid = New DataSet
            dstid = New DataSet

            With objSeqGen
                dsid = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "") 'Getting the next value of the Seq. id
                If dsid.Tables.Count > 0 Then
                    If dsid.Tables(0).Rows.Count > 0 Then 'If a value exists
                        StrLclTranId = dsid.Tables(0).Rows(0).Item("Value") 'Assigning the value to a string var.

                        dstid = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, StrLclTranId, strPurpose, "", strBrID), "") 'Setting the next value of the Seq. id
                        If dstid.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            'Assigning the value to string 
                            StrLclTranId = dstid.Tables(0).Rows(0).Item("Value") 'Assigning the value to a string var.
                        End If
                        FnSetAutoNum = StrLclTranId 'Returning the value
                        Exit Function
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Neither Select case adds anything, so ColVal and ColId reach FnRtnListItem empty; the
    ''' resulting dataset is returned as XML, and the reference is cleared in Finally after
    ''' StrOutxml has been built.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String 'Purpose added
        Dim ColId As New Collection
        Dim ColVal As New Collection
        Dim StrOutxml As String
        Dim dsRtnList As New DataSet
        'Modifications for Internal only
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            Select Case strPurpose
                Case Is = "BSOPR"

                Case Is = "CY"

            End Select
            objsys.FuncInitComp()
            dsRtnList = objsys.FnRtnListItem(strUnqID, strPurpose, ColVal, ColId)
            StrOutxml = objTheDll.FnDSToXML(dsRtnList)
            FnRtnListItem = StrOutxml

        Catch ex As Exception
            Throw

        Finally
            dsRtnList = Nothing
        End Try
    End Function

    Public Property ParentScrId() As String 'to set the ParentScreenId property
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' The Upload branch of FnCallFrmUIEvent reads ParentMnuId and ParentXML, so they must be set
    ''' before that call for the parent entry to be queued.
    ''' </summary>
    Public Property ParentMnuId() As String 'to set the ParentMenuId property
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String  'to get the ParentXML property
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every FuncGetXMLString call that fills ColnEntVar, so it should be set before any
    ''' event method runs.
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
