' Handles one maintenance screen that stores a screen ID with an operation ID. It saves, approves,
' rejects, drafts, fetches and deletes these records through a pending-entry store, a draft store
' and a data-access class. Each public method parses the request XML into the shared fields
' ColnEntVar and ds, then reads context values from the entity collection. It builds the
' connection key strUniqId from those values and branches on the operation tag. Results come back
' as a string array: element 0 is "-1" for success, and element 1 is the response XML rebuilt from
' the entity collection and a dataset. Every call overwrites the shared fields, so two calls on
' one instance must not overlap.
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Public Class OM_SAMDataSrc
    ''' <summary>
    ''' Serialized snapshot of the request dataset. It is stored as the pending or draft copy in
    ''' FnSetToDB.
    ''' </summary>
    Private strscreenxml As String
    Dim strErrMsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private objBbkConfig As New CBS_Config
    Dim strUniqId, strMenuId, strScrID As String
    Dim strCrtdBy, strCrtdDt, strLoginTime As String
    Dim strMainval, StrBrId As String
    ''' <summary>
    ''' Entity/context values parsed from the request XML. Each method reads values such as evMnuId
    ''' from it, and it is passed back into every response so changes made with FnChngEntColValues
    ''' reach the caller.
    ''' </summary>
    Private ColnEntVar() As Collection
    Dim objXMLMsg As New clsXMLMessage
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Shared result array with indexes 0 to 2. Most data-access calls replace it with their own
    ''' returned array, so after a call only index 0 and index 1 are set by this code.
    ''' </summary>
    Private StrLclRet(2) As String
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Data-access object for the screen's main table. It is created again inside most branches
    ''' before use.
    ''' </summary>
    Dim objDALOpr As clsDAL_SAMDataScr
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objdraft As New DAL_Draft
    Dim strlang, strconn, strMode, strPKID, strMsgID As String
    ''' <summary>
    ''' Request dataset filled by the XML parse at the start of each method except FnInitPage, which
    ''' uses a local one. Row 0 of table 0 must carry ScrID and OprtnID.
    ''' </summary>
    Private ds As DataSet
    ''' <summary>
    ''' Copy of ds with audit columns added. It is used only for the insert in the NC/GC branch.
    ''' </summary>
    Private DSIns As DataSet
    Private dsdraft As DataSet
    Dim strScrFldId, strOptrnId, strHdnMenuId As String
    ''' <summary>
    ''' Runs one write operation inside a RepeatableRead transaction keyed by strUniqId. Commits
    ''' only when StrLclRet(0) ends as "-1", rolls back otherwise, and rolls back and rethrows on
    ''' any exception.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Dim dataSet_Temp As DataSet
        Dim objEncode As New WELNONOFRW.FRW.TTDeveloper.Encoder
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            strMenuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Row 0 of TBLCONTROLDEF must exist, otherwise this throws and the Catch block runs.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Connection and transaction key shared by every data call below. For example, menu
            ' "M1", user "U1" and login time "T1" give "M1U1T1".
            strUniqId = strMenuId & strCrtdBy & strLoginTime
            ' Record key used for the pending store and the main table. For example, ScrID "S1"
            ' and OprtnID "O2" give "S1|O2".
            strMainval = ds.Tables(0).Rows(0).Item("ScrID") + "|" + ds.Tables(0).Rows(0).Item("OprtnID")
            ds.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet1") = objEncode.Decode(ds.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet1"))
            ds.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet2") = objEncode.Decode(ds.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet2"))
            ds.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet3") = objEncode.Decode(ds.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet3"))
            Dim objdecode As New WELNONOFRW.FRW.TTDeveloper.Encoder
            strconn = objBbkConfig.GetCnStr()
            objtxn.FuncCreateConnection(strUniqId, strconn)
            ' Every later call passes the same strUniqId, so all writes below share this one
            ' transaction and one commit or rollback decision.
            objtxn.FuncBeginTransaction(strUniqId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strscreenxml = objTDll.FnDSToXML(ds)
            ' New entry (NC or GC): a pending entry is inserted first, then the row is inserted
            ' into the main table. Only the main-table insert's result is kept in StrLclRet, so
            ' only that result decides the commit.
            If strMode = "NC" Or strMode = "GC" Then
                DSIns = New DataSet
                ' DSIns is a separate copy, so the audit columns added next do not appear in ds or
                ' in the response.
                DSIns = ds.Copy
                FnInsValToDS()
                StrLclRet = objuna.FnInsertUnAuth(strUniqId, strMenuId, strMainval, StrBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                objDALOpr = New clsDAL_SAMDataScr
                StrLclRet = objDALOpr.FnInsertDataScr(strUniqId, DSIns, strlang, strErrMsg, strMenuId, strScrID)

                If StrLclRet(0) = "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    StrLclRet(0) = "-1"
                End If
            Else
                ' Modify (MC): a fetch result of "-1" means a pending entry already exists, so it
                ' is updated; otherwise a new one is inserted. The main-table update result then
                ' replaces that outcome and decides the commit.
                If strMode = "MC" Then
                    objDALOpr = New clsDAL_SAMDataScr
                    StrLclRet = objuna.FnFetchFrmUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnUpdateUnAuth(strUniqId, strMenuId, strMainval, StrBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(strUniqId, strMenuId, strMainval, StrBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                    End If
                    StrLclRet = objDALOpr.fnUpdApprDatascr(strUniqId, objTDll.FnDSToXML(ds), strCrtdBy, strCrtdDt, strMode, strMenuId, strScrID)
                    If StrLclRet(0) = "-1" Then

                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Else
                    ' Approve: dataSet_Temp starts as the request dataset, so for any result other
                    ' than "1" the response is built from the request.
                    If strMode = "A" Then
                        dataSet_Temp = ds
                        ' Result "1" means approval passed and index 1 holds the pending entry as
                        ' XML. The other codes, 2 to 5, only choose the message.
                        StrLclRet = objuna.FnApprove(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "1" Then
                            dataSet_Temp = New DataSet

                            objDALOpr = New clsDAL_SAMDataScr
                            ' The approval result wraps the stored screen XML in the first cell of
                            ' its first table. Parsing twice recovers the saved screen dataset,
                            ' which is then applied to the main table in mode "A".
                            dataSet_Temp = objTDll.FnXMLToDS(StrLclRet(1), "")
                            dataSet_Temp = objTDll.FnXMLToDS(dataSet_Temp.Tables(0).Rows(0).Item(0), "")
                            StrLclRet = objDALOpr.fnUpdApprDatascr(strUniqId, objTDll.FnDSToXML(dataSet_Temp), strCrtdBy, strCrtdDt, strMode, strMenuId, strScrID)
                            ' The pending entry is removed only when the update succeeded. It is
                            ' inside the same transaction, so a failed update rolls back and keeps it.
                            If StrLclRet(0) = "-1" Then
                                objuna.FnDeleteUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                                strMsgID = "P003"
                            Else
                                strMsgID = "E014"
                            End If
                        ElseIf StrLclRet(0) = "2" Then
                            strMsgID = "P003"
                            StrLclRet(0) = "-1"
                        ElseIf StrLclRet(0) = "3" Then
                            strMsgID = "P007"
                        ElseIf StrLclRet(0) = "4" Then
                            strMsgID = "P008"
                        ElseIf StrLclRet(0) = "5" Then
                            strMsgID = "P008"
                        End If
                        ' The message is read in the user's language and appended to any messages
                        ' already collected in strErrMsg.
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dataSet_Temp, strErrMsg)
                        ' Approve forces "-1" whatever FnApprove returned, except when applying the
                        ' pending copy failed, which gets E001 at the end and rolls back. Otherwise
                        ' the result is reported only through strMsgID.
                        If strMsgID <> "E014" Then StrLclRet(0) = "-1"
                    Else
                        ' Reject: only a successful reject updates the main table in mode "R" and
                        ' removes the pending entry. The result then chooses P004 or E001.
                        If strMode = "R" Then
                            StrLclRet = objuna.FnReject(strUniqId, strMenuId, strMainval, StrBrId)
                            If StrLclRet(0) = "-1" Then
                                objDALOpr = New clsDAL_SAMDataScr
                                StrLclRet = objDALOpr.fnUpdApprDatascr(strUniqId, objTDll.FnDSToXML(ds), strCrtdBy, strCrtdDt, strMode, strMenuId, strScrID)
                                objuna.FnDeleteUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                            End If
                            If StrLclRet(0) = "-1" Then
                                strMsgID = "P004"
                            Else
                                strMsgID = "E001"
                            End If
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            ' Forcing "-1" here means a reject always commits, even when E001 was
                            ' reported just above.
                            StrLclRet(0) = "-1"
                        Else
                            ' Draft save (NF or GF): the current screen is stored in the draft
                            ' store. Failure sets "0", which also adds E001 below and rolls back.
                            If strMode = "NF" Or strMode = "GF" Then
                                strscreenxml = objTDll.FnDSToXML(ds)
                                StrLclRet = objdraft.FnInsertDraft(strUniqId, strMenuId, strMainval, StrBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                                If StrLclRet(0) = "-1" Then
                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                                    StrLclRet(1) = strErrMsg
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                                    StrLclRet(0) = "-1"
                                Else
                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                                    StrLclRet(1) = strErrMsg
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Any non-success result gets the general error E001 appended, and the response is
            ' rebuilt from the request dataset. This covers the failure paths of the NC/GC, MC,
            ' approve and draft branches.
            If StrLclRet(0) <> "-1" Then
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                StrLclRet(1) = strErrMsg
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUniqId)
            Else
                objtxn.FuncRollbackTransaction(strUniqId)
            End If
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncRollbackTransaction(strUniqId)
            objtxn.FuncCloseConnection(strUniqId)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Adds the audit and state columns for a new record to table 0 of DSIns. The record starts not
    ''' approved and not rejected, with SendtoEdit "Y". The created, modified and approved fields
    ''' all get the current user and log date, and RVersion also gets the log date. If the request's
    ''' table 0 already has any of these columns, Columns.Add throws and the whole save rolls back.
    ''' </summary>
    Private Function FnInsValToDS()
        Try
            FnAddColToDS(DSIns, "Approve", "N")
            FnAddColToDS(DSIns, "Reject", "N")
            FnAddColToDS(DSIns, "SendtoEdit", "Y")
            FnAddColToDS(DSIns, "CrtdBy", strCrtdBy)
            FnAddColToDS(DSIns, "CrtdDt", strCrtdDt)
            FnAddColToDS(DSIns, "LstModBy", strCrtdBy)
            FnAddColToDS(DSIns, "LstModDt", strCrtdDt)
            FnAddColToDS(DSIns, "ApprvdBy", strCrtdBy)
            FnAddColToDS(DSIns, "ApprvdDt", strCrtdDt)
            FnAddColToDS(DSIns, "LstApprvdBy", strCrtdBy)
            FnAddColToDS(DSIns, "LstApprvdDt", strCrtdDt)
            FnAddColToDS(DSIns, "RVersion", strCrtdDt)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to table 0 and sets it on row 0 only. Table 0 must have at least one
    ''' row, and the column name must not already exist there.
    ''' </summary>
    Private Function FnAddColToDS(ByRef Dset As DataSet, ByVal ColName As String, ByVal ColValue As String)
        Try
            Dset.Tables(0).Columns.Add(ColName)
            Dset.Tables(0).Rows(0)(ColName) = ColValue
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads data for display according to the operation tag: M (modify), N (new), U (pending), V
    ''' (view), G (draft) or H (history). Only a connection is opened, with no transaction. The
    ''' Finally block closes it on every path, including the early Returns inside the M branch.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Dim dsRecSts As New DataSet
        Dim ds4 As New DataSet
        Dim ds5 As New DataSet()
        Dim ds3 As New DataSet
        Dim ds10 As DataSet
        Dim ds70 As DataSet
        Dim Str_XMLDet_2 As String
        Dim StrArr_errmsg() As String
        Dim strRecSts(2) As String
        Dim StrUnAuthRet() As String
        Dim strkeyval As String
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMenuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strUniqId = strMenuId & strCrtdBy & strLoginTime
            strMainval = ds.Tables(0).Rows(0).Item("ScrID") + "|" + ds.Tables(0).Rows(0).Item("OprtnID")
            strScrFldId = ds.Tables(0).Rows(0).Item("ScrID")
            strOptrnId = ds.Tables(0).Rows(0).Item("OprtnID")
            ' Hidden menu list used to check that the operation ID exists for this menu.
            strHdnMenuId = ds.Tables("TBLCONTROL").Rows(0).Item("HdnMenuIDLst")

            strconn = objBbkConfig.GetCnStr()
            objtxn.FuncCreateConnection(strUniqId, strconn)


            ' Modify: three checks run in order. The screen ID must exist, the operation ID must
            ' exist for the hidden menu list, and the main record must exist. The first check that
            ' fails returns "0" with V002 or V031.
            If strMode = "M" Then
                objDALOpr = New clsDAL_SAMDataScr
                ds10 = objDALOpr.FnSelchkScrIDExst(strUniqId, strScrFldId)
                If ds10.Tables(0).Rows.Count <> 0 Then
                    ds10 = objDALOpr.FnSelchkOprtnIDExst(strUniqId, strHdnMenuId, strOptrnId)
                    If ds10.Tables(0).Rows.Count <> 0 Then
                        ds10 = objDALOpr.fnSelChkMainTableRec(strUniqId, strMainval)
                        If ds10.Tables(0).Rows.Count = 0 Then
                            ' The message text is split on "|". V031 uses part 1, so its resource
                            ' text must contain a "|" or the index fails.
                            StrArr_errmsg = objXMLMsg.FnGetMsg("V031", strlang, "", "", "").Split("|")
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V031", "Validation", "KeyField " & StrArr_errmsg(1), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        End If
                    Else
                        StrArr_errmsg = objXMLMsg.FnGetMsg("V002", strlang, "", "", "").Split("|")
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", "" & StrArr_errmsg(0) & " OprtnID", "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                Else
                    StrArr_errmsg = objXMLMsg.FnGetMsg("V002", strlang, "", "", "").Split("|")
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", "" & StrArr_errmsg(0) & " ScrId", "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    StrLclRet(0) = "0"
                    Return StrLclRet
                End If
                ' A pending entry takes precedence over the main table. When one exists ("-1"),
                ' the caller gets the pending copy instead of the stored record.
                StrUnAuthRet = objuna.FnFetchFrmUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                Dim ds_unauth As New DataSet

                If StrUnAuthRet(0) = "-1" Then
                    Dim dataset_rec As DataSet
                    dataset_rec = objTDll.FnXMLToDS(StrUnAuthRet(1), "")
                    ' Same double unwrap as in approval. The stored screen XML sits in the first
                    ' cell of the first table.
                    ds_unauth = objTDll.FnXMLToDS(dataset_rec.Tables(0).Rows(0).Item(0), "")
                    Dim ds13 As New DataSet
                    strRecSts = objDALOpr.FnFetchRecStatus(strUniqId, strMainval)
                    ' Status fields are copied into the entity values only when the status fetch
                    ' returns "1": SendToEdit, last modifier and last modified date.
                    If strRecSts(0) = "1" Then
                        ds13 = objTDll.FnXMLToDS(strRecSts(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds13.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds13.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds13.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds_unauth, strErrMsg)
                Else
                    objDALOpr = New clsDAL_SAMDataScr
                    ' The main-table row comes back as XML in index 1. ds5 must contain
                    ' SAM_tBOGrdDetls, because the template below is written to its row 0.
                    StrLclRet = objDALOpr.FnSelectFrmMain(strUniqId, strMainval, ds)
                    ds5 = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds70 = objDALOpr.FnSelectHeadNme(strUniqId, strOptrnId)
                    Dim xyz1 As New Text.StringBuilder
                    ' Builds an attribute template from the head names: each name gets a leading
                    ' space and a trailing "=", then every "=" becomes ="" . For example, names
                    ' Amt and Cur give " Amt= Cur=", which becomes Amt="" Cur="" with a leading
                    ' space.
                    For i As Integer = 0 To ds70.Tables(0).Rows.Count - 1
                        xyz1.Append(" ")
                        xyz1.Append(ds70.Tables(0).Rows(i).Item(0))
                        xyz1.Append("=")
                    Next
                    Str_XMLDet_2 = xyz1.Replace("=", "=""""").ToString()
                    If Not ds5.Tables("SAM_tBOGrdDetls").Columns.Contains("XMLDet2") Then
                        ds5.Tables("SAM_tBOGrdDetls").Columns.Add("XMLDet2")
                    End If
                    ds5.Tables("SAM_tBOGrdDetls").Rows(0).Item("XMLDet2") = Str_XMLDet_2
                    StrLclRet(1) = objTDll.FnDSToXML(ds5)
                    ' The select result decides the reply: "-1" returns the main-table data with
                    ' status, anything else returns the request dataset with "0".
                    If StrLclRet(0) = "-1" Then
                        Dim ds12 As New DataSet
                        strRecSts = objDALOpr.FnFetchRecStatus(strUniqId, strMainval)
                        If strRecSts(0) = "1" Then
                            ds12 = objTDll.FnXMLToDS(strRecSts(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds12.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds12.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds12.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds5, strErrMsg)
                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                End If

            Else

                ' New: the three detail strings are built first. Column 0 of the screen rows gives
                ' XMLDet1, the head names give the XMLDet2 template, and column 1 gives XMLDet3.
                ' They are written only if validation passes.
                If strMode = "N" Then
                    objDALOpr = New clsDAL_SAMDataScr
                    Dim xyz As New Text.StringBuilder
                    Dim xyz2 As New Text.StringBuilder
                    Dim dt As New Data.DataTable
                    Dim ds40 As DataSet
                    ds40 = objDALOpr.FnSelcScrID(strUniqId, strScrFldId)
                    For i As Integer = 0 To ds40.Tables(0).Rows.Count - 1
                        xyz.Append(" ")
                        xyz.Append(ds40.Tables(0).Rows(i).Item(0))
                    Next

                    ' Only the first-column values have "&lt;" turned back into "<". The
                    ' second-column values in xyz2 are used unchanged.
                    strkeyval = xyz.Replace("&lt;", "<").ToString()
                    For i As Integer = 0 To ds40.Tables(0).Rows.Count - 1

                        xyz2.Append(" ")
                        xyz2.Append(ds40.Tables(0).Rows(i).Item(1))

                    Next
                    Dim strStr As String = xyz2.ToString()
                    ds70 = objDALOpr.FnSelectHeadNme(strUniqId, strOptrnId)

                    Dim xyz1 As New Text.StringBuilder

                    For i As Integer = 0 To ds70.Tables(0).Rows.Count - 1
                        xyz1.Append(" ")
                        xyz1.Append(ds70.Tables(0).Rows(i).Item(0))
                        xyz1.Append("=")

                    Next
                    Str_XMLDet_2 = xyz1.Replace("=", "=""""").ToString()

                    ' Screen ID and operation ID must exist. The main record must not exist yet,
                    ' otherwise V027 is returned.
                    ds10 = objDALOpr.FnSelchkScrIDExst(strUniqId, strScrFldId)
                    If ds10.Tables(0).Rows.Count <> 0 Then
                        ds10 = objDALOpr.FnSelchkOprtnIDExst(strUniqId, strHdnMenuId, strOptrnId)
                        If ds10.Tables(0).Rows.Count <> 0 Then
                            ds10 = objDALOpr.fnSelChkMainTableRec(strUniqId, strMainval)
                            If ds10.Tables(0).Rows.Count <> 0 Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V027", "Validation", objTDll.FNReadResource("V027", strlang, "MSG"), "")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                                StrLclRet(0) = "0"
                            Else
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                                StrLclRet(0) = "-1"
                            End If
                        Else
                            StrArr_errmsg = objXMLMsg.FnGetMsg("V002", strlang, "", "", "").Split("|")
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", "" & StrArr_errmsg(0) & " OprtnId", "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            StrLclRet(0) = "0"

                        End If
                    Else
                        StrArr_errmsg = objXMLMsg.FnGetMsg("V002", strlang, "", "", "").Split("|")
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "Validation", "" & StrArr_errmsg(0) & " ScrId", "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "0"
                    End If

                    If StrLclRet(0) = "-1" Then
                        ' Record identifier built from both keys. For example, "S1" and "O2" give
                        ' "OPRTN_S1_O2". Table 0 of the request must already have the XMLID and
                        ' XMLDet columns.
                        ds.Tables(0).Rows(0).Item("XMLID") = "OPRTN_" & strScrFldId & "_" & strOptrnId
                        ds.Tables(0).Rows(0).Item("XMLDet2") = Str_XMLDet_2
                        ds.Tables(0).Rows(0).Item("XMLDet1") = strkeyval
                        ds.Tables(0).Rows(0).Item("XMLDet3") = strStr
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                ElseIf strMode = "U" Then

                    ' Pending entry looked up by the primary key from TBLCONTROLDEF rather than by
                    ' strMainval. It is unwrapped twice like the other stored copies, and the
                    ' returned status code is passed through unchanged.
                    StrLclRet = objuna.FnGETUnAuth(strUniqId, strPKID)
                    ds4 = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds3 = objTDll.FnXMLToDS(ds4.Tables(0).Rows(0).Item(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds3, strErrMsg)
                ElseIf strMode = "V" Then

                    Dim dataset_xml1 As New DataSet
                    Dim dtMast As New DataTable
                    Dim strXml1 As String
                    objDALOpr = New clsDAL_SAMDataScr
                    ' View: the record is shown only when the stored row is approved ("Y").
                    ' Otherwise, or when there is no row, P019 is returned with "0". These
                    ' messages are always read in en-US, not in strlang.
                    ds10 = objDALOpr.fnSelDataScrView(strUniqId, strMainval)
                    If ds10.Tables(0).Rows.Count <> 0 Then
                        If ds10.Tables(0).Rows(0).Item("Approve") = "Y" Then
                            strXml1 = objTDll.FnDSToXML(ds10)
                            ds10 = objTDll.FnXMLToDS(strXml1, "")
                            ds4 = ds10.Copy
                            ' The control tables are copied because a DataTable already in one
                            ' DataSet cannot be added to another. The view response carries them
                            ' alongside the stored data.
                            dtMast = ds.Tables("TBLCONTROL").Copy
                            ds4.Tables.Add(dtMast)
                            dtMast = ds.Tables("TBLCONTROLDEF").Copy
                            ds4.Tables.Add(dtMast)
                            dtMast = ds.Tables("TBLOMTASK").Copy
                            ds4.Tables.Add(dtMast)
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds4, strErrMsg)
                            StrLclRet(0) = "-1"
                        Else
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "Validation", objTDll.FNReadResource("P019", "en-US", "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            StrLclRet(0) = "0"
                        End If
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "Validation", objTDll.FNReadResource("V017", "en-US", "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "0"
                    End If
                ElseIf strMode = "G" Then
                    ' Draft fetch: when a draft exists, its first table overwrites ds row 0 column
                    ' by column by position. The draft table must have at least as many columns as
                    ' ds table 0, in the same order.
                    dsdraft = New DataSet
                    StrLclRet = objdraft.FnGetDraft(strUniqId, strPKID)
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                            ds.Tables(0).Rows(0).Item(i) = dsdraft.Tables(0).Rows(0).Item(i)
                        Next
                        ' The primary key in TBLCONTROLDEF is set back to the value read from the
                        ' request.
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                ElseIf strMode = "H" Then
                    ' History: the grid-detail table of the request is replaced by a copy of the
                    ' first history table. Copy is needed because that table still belongs to ds4.
                    Dim dt As New Data.DataTable
                    objDALOpr = New clsDAL_SAMDataScr
                    ds4 = objDALOpr.FnSelectHistory(strUniqId, strPKID)
                    If ds4.Tables(0).Rows.Count <> 0 Then
                        dt = ds4.Tables(0).Copy
                        ds.Tables.Remove("SAM_tBOGrdDetls")
                        ds.Tables.Add(dt)
                        ' Marks all rows as unchanged before the dataset is serialized into the
                        ' response.
                        ds.AcceptChanges()
                        ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "0"
                    End If
                End If
            End If
            Return StrLclRet
        Catch ex As Exception
            Throw ex
        Finally
            objtxn.FuncCloseConnection(strUniqId)
        End Try
    End Function
    ''' <summary>
    ''' Adds an explicitly String-typed column to table 0 and sets it on row 0. It has the same
    ''' preconditions as FnAddColToDS.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes a record inside a RepeatableRead transaction. Pending entries are removed first,
    ''' then the main-table row. The transaction commits after both the success and the failure
    ''' branch; only an exception rolls it back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean)


        objDALOpr = New clsDAL_SAMDataScr
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMenuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strUniqId = strMenuId & strCrtdBy & strLoginTime
            strMainval = ds.Tables(0).Rows(0).Item("ScrID") + "|" + ds.Tables(0).Rows(0).Item("OprtnID")
            strScrFldId = ds.Tables(0).Rows(0).Item("ScrID")
            strOptrnId = ds.Tables(0).Rows(0).Item("OprtnID")
            strconn = objBbkConfig.GetCnStr()
            objtxn.FuncCreateConnection(strUniqId, strconn)
            objtxn.FuncBeginTransaction(strUniqId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            ' The main-table delete runs only if removing the pending entries returned "-1". On
            ' failure, the message text in index 1 of that result is sent back with "0".
            StrLclRet = objuna.FnDelUnAuthRecs(strUniqId, strMenuId, strMainval, strlang)
            If StrLclRet(0) = "-1" Then
                objDALOpr.FnDelete(strUniqId, strMainval)
                StrLclRet(0) = "-1"
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Else
                StrLclRet(0) = "0"
                strErrMsg = StrLclRet(1)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If

            objtxn.FuncCommitTransaction(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncRollbackTransaction(strUniqId)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUniqId)
        End Try
    End Function
    ''' <summary>
    ''' Prepares the initial page. It parses into a local dataset named DETAIL, stamps the user's
    ''' branch into tblControl, sets evTASKNAME to "LowLevel", and always reports "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal allowoverride As Boolean) As String()

        Dim ds As New DataSet()

        Dim StrInitStateReturnSet(2) As String
        Try
            ds.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)

            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("tblControl").Rows(0).Item("OprBrId") = StrBrId
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
            StrInitStateReturnSet(0) = "-1"
            StrInitStateReturnSet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return StrInitStateReturnSet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Has no body, so every call returns Nothing.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctlName As String, ByVal EventName As String, ByVal allowoverride As Boolean) As Object

    End Function

#Region "OMInterface_Sr properties"
    Public Property ScrXmlCaption() As String
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
        Get
            Return _ScrXmlCaption
        End Get
    End Property
    ''' <summary>
    ''' Schema passed to every request parse, so it should be set before any of the public methods
    ''' are called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
        Get
            Return _ScrXmlSchema
        End Get
    End Property
#End Region


End Class
