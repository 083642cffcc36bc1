' Handles save, fetch, delete, page-setup and list requests for a payout-type entry screen, each
' passed in as an XML message. Each entry point parses the XML into the shared ds DataSet and the
' ColnEntVar environment collection. It builds a connection key, strUniqId, opens a connection
' under that key, then branches on the operation tag held in strMode to the data-access,
' business-rule, unauthorised-record, draft and history helpers. Results come back as a string
' array: element 0 is "-1" when the outcome counts as success, and element 1 is screen XML rebuilt
' from ds, ColnEntVar and the messages gathered in strErrMsg. FnSetToDB and FnDeleteFrmDB run
' inside a read-committed transaction that is committed only when element 0 is "-1".
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.ExtnTTDataAccess
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.TTSeqCreator
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTHistory
Imports WELNONOFRW.FRW.TTCorpAction

''' <summary>
''' Every request writes its values into the instance fields below, so one call's values stay in
''' place and are visible to the next call on the same object.
''' </summary>
Public Class OM_PayoutTypeEnt

    ''' <summary>
    ''' Holds the parsed screen data. Several fetch modes replace it entirely with a dataset rebuilt
    ''' from stored XML.
    ''' </summary>
    Dim ds As New DataSet
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objXMLMsg As New clsXMLMessage
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objuna As New TTUnAuthorized
    Dim objTDll As New TTDeveloper.StrManip
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' ObjDAL and ObjBL are created again at the start of each request method. FnDeleteFrmDB
    ''' creates only ObjDAL.
    ''' </summary>
    Dim ObjDAL As clsDAL_PayoutTypeEnt
    Dim ObjBL As clsBL_PayoutTypeEnt

    ''' <summary>
    ''' Passed to FuncGetXMLString as the validation schema, so the ScrXmlSchema property must be
    ''' set before any request method is called.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    ''' <summary>
    ''' Asks the sequence creator for the next value of the given sequence type. The returned XML is
    ''' converted to a DataSet and the "Value" column of its first row is returned. If there are no
    ''' rows, the function ends without a Return and so yields Nothing.
    ''' </summary>
    Private Function FnAutoGenePayID(ByVal strUniqId As String, _
                                     ByVal strType As String) As String
        Dim dsvouid As New DataSet
        Try
            dsvouid = objTDll.FnXMLToDS(objSeqGen.GetNextValue(strUniqId, strType))
            If dsvouid.Tables(0).Rows.Count <> 0 Then
                Return CStr(dsvouid.Tables(0).Rows(0)("Value"))
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Offers the caller's proposed value to the sequence creator through SetNextValue. It returns
    ''' the generated "Value" when the creator reports "Changed" other than "0", and otherwise
    ''' returns the caller's value unchanged.
    ''' </summary>
    Private Function FnAutoGenePayID(ByVal strUniqId As String, ByVal strCutValue As String, ByVal strType As String)

        Dim dsvouid As New DataSet
        Dim strCutVal As String
        Try
            dsvouid = objTDll.FnXMLToDS((objSeqGen.SetNextValue(strUniqId, strCutValue, strType)))
            ' The first row is read without a row-count check, so an empty result throws here and
            ' the exception is rethrown to the caller.
            If dsvouid.Tables(0).Rows(0)("Changed") <> "0" Then strCutVal = CStr(dsvouid.Tables(0).Rows(0)("Value")) Else strCutVal = strCutValue
            Return strCutVal
        Catch ex As Exception
            Throw ex
        End Try

    End Function


#Region " Global Entity Variables"
    ''' <summary>
    ''' Filled by FuncGetXMLString with the environment values (user, branch, menu, operation tag
    ''' and so on). Those values are read back by name through FnRtnEntColValue and changed through
    ''' FnChngEntColValues.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strErrMsg As String
    Dim StrBrId, strScreenXml As String
    Dim strUniqId As String
    Dim strMenuId, strScrID, strCrtdBy, strCrtdDt, strLoginTime, strMainval As String
    ''' <summary>
    ''' Dim with an upper bound of 2 gives indices 0 to 2, but only 0 and 1 are used. The array is
    ''' often replaced wholesale by arrays returned from the helpers.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strlang, strconn As String

    Dim strMode, strPKID, strMsgID As String
    Dim strScrFldId, strOptrnId, strHdnMenuId As String
    Dim strTblName As String
#End Region

#Region "Assign Env Values"
    ''' <summary>
    ''' Parses and schema-checks the request XML into ds and ColnEntVar, then copies the environment
    ''' values into the class fields. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB all call it first,
    ''' because strUniqId, strMainval, strMode and strPKID set here drive their later steps.
    ''' </summary>
    Private Function FnAssgnEnvVar(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet)
        Try
            'Schema Validation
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
            ' Needs a TBLCONTROLDEF table with at least one row. Without it, the exception is
            ' rethrown before any connection is opened.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            ' The connection key joins menu, user and login time. For example, menu "M1", user
            ' "U7" and time "0930" give "M1U70930". The same key must be used for every create,
            ' transaction, commit and close call on that connection.
            strUniqId = strMenuId & strCrtdBy & strLoginTime
            ' The payout-type ID from the first row of the first table is the record key passed to
            ' every DAL and unauthorised-record call.
            strMainval = CStr(ds.Tables(0).Rows(0)("payOuttypeID"))
            strTblName = ds.Tables(0).TableName
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Saves the screen according to the operation tag: new or draft-based create, modify, approve,
    ''' reject, or draft save. Validation, ID generation and the DAL call all run in one transaction
    ''' that is committed or rolled back at the end from element 0.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()

        ObjDAL = New clsDAL_PayoutTypeEnt
        ObjBL = New clsBL_PayoutTypeEnt

        Try
            FnAssgnEnvVar(strXml, ColnEntVar, ds)

            Dim strDrPrdid, strDrBOId, strDrCategory, strCrPrdId, strCrBOId, strCrCategory, AccountTypeID, strNodeID As String

            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema

            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            objtxn.FuncBeginTransaction(strUniqId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Takes a snapshot of the screen XML before any ID change. If a new ID is assigned
            ' below, the snapshot is rebuilt.
            strScreenXml = objTDll.FnDSToXML(ds)

            AccountTypeID = CStr(ds.Tables(0).Rows(0)("payOuttypeID"))

            strDrPrdid = CStr(ds.Tables(0).Rows(0)("DrPrdID"))
            strDrBOId = CStr(ds.Tables(0).Rows(0)("DrBOId"))
            strCrPrdId = CStr(ds.Tables(0).Rows(0)("CrPrdID"))
            strCrBOId = CStr(ds.Tables(0).Rows(0)("CrBOId"))


            ' The "NF" draft save skips business validation. Every other mode must pass FnValidate
            ' on the debit and credit product and BO IDs.
            If strMode <> "NF" Then
                StrLclRet = ObjBL.FnValidate(strUniqId, strDrPrdid, strDrBOId, strCrPrdId, strCrBOId, strErrMsg, strlang)

                ' A "0" from FnValidate means validation failed. Its message becomes the error
                ' text and the request returns at once, closing the connection without a commit or
                ' rollback call.
                If StrLclRet(0) = "0" Then
                    strErrMsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    objtxn.FuncCloseConnection(strUniqId)
                    Return StrLclRet
                End If
            End If


            Select Case strMode
                Case "NC", "GC"
                    ' For "NC" and "GC" the entered ID is offered to the sequence. If the sequence
                    ' issues a different one, the row, the XML snapshot and strMainval are all
                    ' switched to it, and a P010 message tells the user which ID was assigned.
                    AccountTypeID = FnAutoGenePayID(strUniqId, AccountTypeID, "PAYENT")
                    If ds.Tables(0).Rows(0)("payOuttypeID") <> AccountTypeID Then
                        ds.Tables(0).Rows(0)("payOuttypeID") = AccountTypeID
                        strScreenXml = objTDll.FnDSToXML(ds)
                        strMainval = CStr(ds.Tables(0).Rows(0)("payOuttypeID"))
                        Dim strmsg As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "payOuttypeID")
                        ' The caption read for the ID field is joined with itself by "|" and
                        ' passed as the message parameters for resource text P010.
                        strmsg = clsXMLMessage.FnAssgnMsgParam(strmsg & "|" & strmsg, objTDll.FNReadResource("P010", strlang))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "PROCESS", strmsg & " : " & AccountTypeID, "")
                    End If
                    ' Stores the new record with the final ID and screen XML. A "-1" result adds
                    ' the P006 message and returns the refreshed screen XML.
                    StrLclRet = CType(ObjDAL.FnInserRec(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt, strScreenXml, strScrID), String())
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Case "MC"
                    ' Modify ("MC") updates the record and, on "-1", adds the P001 message.
                    ' Element 0 is left as the DAL returned it, so any other code leads to a
                    ' rollback.
                    StrLclRet = CType(ObjDAL.FnUpdateRec(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt, strScreenXml, StrBrId, strMode, strScrID), String())
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strlang), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Case "A"
                    ' Approve and reject use element 1 of the DAL result as the resource key for
                    ' the message text. Element 0 is then reduced to either "-1" or "0".
                    StrLclRet = ObjDAL.FnApprove(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt, strMode)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(StrLclRet(1), strlang), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                    End If
                Case "R"
                    StrLclRet = ObjDAL.FnReject(strUniqId, strMenuId, strMainval, StrBrId, strMode, strScreenXml, strCrtdBy, strCrtdDt)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(StrLclRet(1), strlang), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                    End If
                Case "NF", "GF"
                    ' Draft save ("NF", "GF") adds P005 on "-1". Otherwise it adds the Err001
                    ' error message, and element 0 keeps the DAL's code, which leads to a
                    ' rollback.
                    StrLclRet = CType(ObjDAL.FnDraftConf(strUniqId, strMenuId, strMainval, StrBrId, strScreenXml, strCrtdBy, strCrtdDt), String())
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang), "")
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang), "")
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
            End Select
            ' Commits only on "-1". Every other code, including "0" and any other DAL value, rolls
            ' back.
            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUniqId)
            Else
                objtxn.FuncRollbackTransaction(strUniqId)
            End If
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            ' Any exception rolls back and closes the connection under the same key before being
            ' rethrown.
            objtxn.FuncRollbackTransaction(strUniqId)
            objtxn.FuncCloseConnection(strUniqId)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads screen data for display according to the operation tag. It reads only, so a connection
    ''' is opened without a transaction and is closed on both the normal and the exception path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Dim dsh As New DataSet
        Dim strAuthCode As String

        Try
            'Create Object for executing the Business Logic Functions
            ObjDAL = New clsDAL_PayoutTypeEnt
            ObjBL = New clsBL_PayoutTypeEnt
            FnAssgnEnvVar(strXml, ColnEntVar, ds)

            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)

            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema
            Select Case strMode

                Case "N"
                    ' New mode ("N") fills the ID column with the next "PAYENT" sequence value
                    ' before the screen is returned.
                    ds.Tables(0).Rows(0)("PayOutTypeID") = FnAutoGenePayID(strUniqId, "PAYENT")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                Case "M"
                    ' Modify fetch ("M") first checks that the ID exists. A "0" result returns its
                    ' message as an error and loads no data.
                    StrLclRet = ObjBL.FnChkPayIDExt(strUniqId, strMainval, strErrMsg, strlang)

                    If StrLclRet(0) = "0" Then
                        strErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Else
                        '*** Fetch  For UnAuthorised Record

                        StrLclRet = objuna.FnFetchFrmUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                        ' When an unauthorised copy of the record exists, the screen shows that
                        ' pending copy instead of the stored record.
                        If StrLclRet(0) = "-1" Then
                            ds = objTDll.FnXMLToDS(StrLclRet(1))
                            ' The stored XML is wrapped: the first cell of the first row holds the
                            ' actual screen XML, so it is converted twice.
                            ds = objTDll.FnXMLToDS(CStr(ds.Tables(0).Rows(0)(0)))
                            Dim dsmod As New DataSet
                            StrLclRet = ObjDAL.FnFetchRecStatus(strUniqId, strMainval)
                            ' FnFetchRecStatus signals success with "1", unlike the "-1" used
                            ' elsewhere. Its SendToEdit, LstModBy and LstModDt values are copied
                            ' into the environment so the screen can show modification status.
                            If StrLclRet(0) = "1" Then
                                dsmod = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsmod.Tables(0).Rows(0)("SendToEdit")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsmod.Tables(0).Rows(0)("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsmod.Tables(0).Rows(0)("LstModDt")))
                            End If
                            'Fetches the unautheticed
                            ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                        Else

                            ' With no pending copy, the record is read into ds from the main data,
                            ' and the same status fields are then copied in.
                            StrLclRet = ObjDAL.FnSelect(strUniqId, strMainval, ds)

                            Dim dsmod1 As New DataSet
                            StrLclRet = ObjDAL.FnFetchRecStatus(strUniqId, strMainval)
                            If StrLclRet(0) = "1" Then
                                dsmod1 = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsmod1.Tables(0).Rows(0)("SendToEdit")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsmod1.Tables(0).Rows(0)("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsmod1.Tables(0).Rows(0)("LstModDt")))
                            End If

                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    End If

                Case "U"
                    ' Mode "U" loads the unauthorised record by the control table's primary key,
                    ' unwrapping the XML twice as in the modify path.
                    StrLclRet = objuna.FnGETUnAuth(strUniqId, strPKID)
                    'Undertake Modify
                    ds = objTDll.FnXMLToDS(StrLclRet(1))
                    ds = objTDll.FnXMLToDS(CStr(ds.Tables(0).Rows(0)(0)))
                    'Fetches the unautheticed
                    ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Case "V"

                    'View For View Mode 
                    StrLclRet = ObjDAL.FnGetView(strUniqId, strMainval, ds)

                    If StrLclRet(0) = "-1" Then
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        'Const Msg ID is occured
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, StrLclRet(1), "Validation", objTDll.FNReadResource(StrLclRet(1), strlang), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Exit Select

                    End If
                Case "G"
                    ' Draft mode ("G") reads the saved draft by key and rebuilds ds from its
                    ' XmlStr column. The key is written back into TBLCONTROLDEF so that a later
                    ' save in "GC" or "GF" mode refers to the same draft. If the draft is not
                    ' found, element 0 keeps the value FnGetDraft returned.
                    StrLclRet = objdraft.FnGetDraft(strUniqId, strPKID)
                    If StrLclRet(0) = "-1" Then
                        ds = objTDll.FnXMLToDS(StrLclRet(1))
                        Dim strXMLString As String
                        strXMLString = CStr(ds.Tables(0).Rows(0)("XmlStr"))
                        ds = objTDll.FnXMLToDS(strXMLString)
                        'Update Screen Control Table with HDU_PK_ID
                        ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If

                Case "H"
                    Dim dtHistory As New DataTable
                    'fetch history details.
                    dsh = ObjDAL.FnSelectHistory(strUniqId, strPKID)

                    ' When the history has no rows, the request is answered with "0".
                    If dsh.Tables(0).Rows.Count <> 0 Then
                        ' A copy is needed because a DataTable that already belongs to the history
                        ' DataSet cannot be added to a second DataSet.
                        dtHistory = dsh.Tables(0).Copy

                        ' Requires ds to contain a table with this exact name, or Remove throws.
                        ds.Tables.Remove("SAM_tAcctPayOutTypeEnt")
                        ds.Tables.Add(dtHistory)
                        ds.AcceptChanges()
                        'Fetches the unautheticed
                        ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "0"
                    End If
            End Select
            'Don't change this position
            'It should come only after all other select cases
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(strUniqId)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes the pending unauthorised entries first, then the record itself, inside one
    ''' transaction. The record delete runs only when clearing the pending entries returns "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean)

        ObjDAL = New clsDAL_PayoutTypeEnt
        Try
            Try
                FnAssgnEnvVar(strXml, ColnEntVar, ds)

                strconn = objBbkConfig.GetCnStr
                objtxn.FuncCreateConnection(strUniqId, strconn)
                objtxn.FuncBeginTransaction(strUniqId, DAComCon.UdtTransactionLevel.ReadCommitted)
                StrLclRet = objuna.FnDelUnAuthRecs(strUniqId, strMenuId, strMainval, strlang)
                If StrLclRet(0) = "-1" Then
                    StrLclRet = ObjDAL.FnDelete(strUniqId, strMainval)
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strlang), "")
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Else
                    ' If clearing the pending entries fails, its element 1 becomes the error
                    ' message and "0" forces a rollback.
                    StrLclRet(0) = "0"
                    strErrMsg = StrLclRet(1)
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
                Throw ex
            End Try

        Finally
            ' Closes the connection on every exit path, including after the inner Catch has rolled
            ' back.
            objtxn.FuncCloseConnection(strUniqId)

        End Try
    End Function

    'This Method is used for InitWindow call(Control Panel Classification
    Public Function FnInitPage(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        ' Prepares the initial screen. It uses its own DataSet named "DETAIL" and opens no
        ' database connection.
        Dim dsControl As New DataSet
        Dim strVal(2) As String
        Try

            dsControl.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsControl, strErrMsg, _ScrXmlSchema)

            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Needs a tblControl table with at least one row, which receives the operator's branch
            ' ID from the environment.
            dsControl.Tables("tblControl").Rows(0)("OprBrId") = StrBrId

            'this to chng the task flow from "MEDIUMLEVEL" to "LOWLEVEL"
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
            ' Returns "-1" with the screen XML, which now carries the changed task-name value.
            strVal(0) = "-1"
            strVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsControl, strErrMsg)
            Return strVal
        Catch
            Throw
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctlName As String, ByVal EventName As String, ByVal allowoverride As Boolean)

    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It parses the request directly instead of
    ''' calling FnAssgnEnvVar, so it needs neither TBLCONTROLDEF nor a payOuttypeID row.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dsSearchData As New DataSet

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsSearchData, strErrMsg, _ScrXmlSchema)

            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMenuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ObjWELNONO.FuncInitComp()

            ' strUniqId and strconn are assigned here from this request's values.
            strUniqId = strMenuId & strCrtdBy & strLoginTime
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            ' The list is fetched through the connection opened under this request's key, which is
            ' then closed before the DataSet is returned as XML.
            dsSearchData = ObjWELNONO.FnRtnListItem(strUniqId, strPurpose, Nothing, Nothing)
            objtxn.FuncCloseConnection(strUniqId)
            Return objTDll.FnDSToXML(dsSearchData)

        Catch ex As Exception
            objtxn.FuncCloseConnection(strUniqId)
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Caption XML copied onto the business-logic object for each save or fetch, and read directly
    ''' when building the P010 message.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Schema XML used to validate every incoming request and copied onto the business-logic
    ''' object.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

End Class
