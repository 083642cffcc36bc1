Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper

''' <summary>
''' Business layer for automatic posting purposes. Each public method parses the screen XML, works
''' on the record through the data layer, and returns a string array. Index 0 holds the status and
''' index 1 holds the screen XML with any messages appended.
''' </summary>
Public Class OM_AutoPostDetails
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objTDll As New StrManip
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objdraft As New TTDraft.DAL_Draft
    Dim ObjBL As New BL_AutoPostDetails
    Dim ObjDAl As New DAL_AutoPostDetails

#Region "Common Declarations "

    ''' <summary>
    ''' Every public call overwrites these fields, so one instance can serve only one call at a
    ''' time.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim ColnEntVar() As Collection
    Dim strErrMsg As String
    Dim StrBrId As String
    Dim strScreenXml As String

    Dim strUniqId As String
    Dim strMenuId, strScrID As String
    Dim strCrtdBy, strCrtdDt As String
    Dim strLoginTime As String
    Dim strMainval As String
    ''' <summary>
    ''' Three slots, of which index 0 and index 1 are used here. Most calls replace the whole array
    ''' with the data layer's result, so its length then follows that result.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strlang As String
    Dim strconn As String
    Dim strMode As String
    Dim strPKID As String
    Dim strMsgID As String
    Dim strScrFldId As String
    Dim strOptrnId As String
    Dim ds As New DataSet

    ''' <summary>
    ''' Parses the screen XML into the environment collection and dataset, then caches the session
    ''' values in fields. Throws if TBLCONTROLDEF or the first table has no row, or if a named
    ''' column is absent.
    ''' </summary>
    Private Function FnAssgnEnvVar(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet)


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
            ' The stored primary key of the draft or pending record. Draft, unauthorized and
            ' history calls read it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Key for the connection and transaction in the data access layer. For example, menu
            ' "AP01", user "USR9" and time "093015" give "AP01USR9093015". Every later objtxn call
            ' must pass this same key.
            strUniqId = strMenuId & strCrtdBy & strLoginTime
            ' The purpose value is the record key passed to every data layer call.
            strMainval = ds.Tables(0).Rows(0).Item("Purpose")
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region "Properties Of The Class"

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

#End Region

#Region "Public Function Declaration"

#Region "Function SetToDB "


    ''' <summary>
    ''' Function to save a record.
    ''' </summary>
    ''' <param name="strXml">XmlString to be add.<br />
    ''' <param name="allowoverride ">allowoverride is boolean value to allow override.
    ''' Default it is false, If it is true then allow object to overwrite the data.</param>
    ''' <returns>string array.Create,Connection string with database.<br />
    ''' - If it is Add Mode then returns string array which contains value at index
     '''(0. If failure, it return -1,If successfully data is added return 0). <br />
    ''' - !If it is modify mode then returns string array which contains value at index
    ''' (0. If failure, it return -1,If successfully data is modified return 0).<br />
    ''' - If error occures StrLclRet(1) will have the error message.</returns>
    ''' <remarks> - This function is used to save a new record.</remarks>

    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()

        Try
            FnAssgnEnvVar(strXml, ColnEntVar, ds)
            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            ' Writes run under serializable isolation, so the record read and its write are not
            ' interleaved with other sessions.
            objtxn.FuncBeginTransaction(strUniqId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZED)

            ' The dataset is serialized back to XML and stored with the record, so a later fetch
            ' can rebuild the screen from it.
            strScreenXml = objTDll.FnDSToXML(ds)

            ' NC/GC insert, MC updates, A approves, R rejects and NF/GF save a draft. Any other
            ' mode leaves StrLclRet as it stood before this call, and the commit test below reads
            ' it.
            Select Case strMode
                Case "NC", "GC"

                    StrLclRet = ObjDAl.FnInsert(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt,
                                                strScreenXml, strScrID)
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "PROCESS",
                                                                objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Case "MC"
                    StrLclRet = ObjDAl.FnUpdate(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt,
                                                strScreenXml, StrBrId, strMode, strScrID)
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "PROCESS",
                                                                objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Case "A"

                    ' The data layer returns a resource key in index 1, and it is looked up in the
                    ' user's language for the message.
                    StrLclRet = ObjDAl.FnApprove(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy,
                                                 strCrtdDt, strMode)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, StrLclRet(1), "PROCESS",
                                                            objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    ' Any status other than "-1" is reduced to "0", so the caller sees only these
                    ' two values.
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"

                    Else
                        StrLclRet(0) = "0"
                    End If

                Case "R"
                    StrLclRet = ObjDAl.FnReject(strUniqId, strMenuId, strMainval, StrBrId, strMode, strScreenXml,
                                                strCrtdBy, strCrtdDt)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, StrLclRet(1), "PROCESS",
                                                            objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"

                    Else
                        StrLclRet(0) = "0"
                    End If

                Case "NF", "GF"
                    StrLclRet = ObjDAl.FnDraftConf(strUniqId, strMenuId, strMainval, StrBrId, strScreenXml,
                                                   strCrtdBy, strCrtdDt, strPKID)
                    ' On "-1" the P005 message is added. Otherwise Err001 is added and index 0
                    ' keeps the data layer's status, so the save rolls back.
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS",
                                                                objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err001", "ERROR",
                                                                objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
            End Select
            ' "-1" is the only status that commits. Every other value, including "0", rolls back
            ' the work of this call.
            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUniqId)
            Else
                objtxn.FuncRollbackTransaction(strUniqId)
            End If
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            ' Any exception undoes the transaction before it is rethrown.
            objtxn.FuncRollbackTransaction(strUniqId)
            objtxn.FuncCloseConnection(strUniqId)
            Throw ex
        End Try
    End Function

#End Region

#Region "Function FetchFromDB "
    ''' <summary>
    ''' Function to fetch a record or get view or get history.
    ''' </summary>
    ''' <param name="strXml">XmlString to be fetch.<br />
    ''' <param name="allowoverride ">allowoverride is boolean value to allow override.
    ''' Default it is false, If it is true then allow object to overwrite the data.</param>
    ''' <returns>string array. Create connection string with table.Mode,Pkid and returns string array
    ''' which contains value at index0. If failure, it return -1,If successfully data is
    ''' updated return 0.!</returns>
    ''' <remarks> !1 function return txn ststus
    ''' 2 Table Name<br />
    ''' 3 ChecerList<br />
    ''' 4 counter<br />
    ''' 5 keyOfCollectionNamehavingstoredcolumnValue<br />
    ''' 6 pkidouponWhichRecordsistobeUpdated<br />
    ''' 7 ColumnName</remarks>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Try

            ' Fetches read only, so no transaction is begun.
            FnAssgnEnvVar(strXml, ColnEntVar, ds)
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema
            ' N checks that the purpose does not exist yet. M loads it for change, V views it, U
            ' loads a pending unauthorized copy, G loads a draft and H loads history.
            Select Case strMode
                Case "N"
                    StrLclRet = ObjBL.FnChkPurposeExist(strUniqId, strMainval, strErrMsg, strlang)
                    ' "0" from the check means validation failed, and index 1 then holds the
                    ' message to show.
                    If StrLclRet(0) = "0" Then
                        strErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Exit Select
                    Else
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                Case "M"
                    StrLclRet = ObjBL.FnChkPurpose(strUniqId, strMainval, strErrMsg, strlang)
                    If StrLclRet(0) = "0" Then
                        strErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Exit Select
                    Else
                        ' A pending unauthorized copy, when one exists, is shown instead of the
                        ' live record.
                        StrLclRet = objuna.FnFetchFrmUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                        If StrLclRet(0) = "-1" Then
                            ' The unauthorized store returns XML whose first cell holds the screen
                            ' XML, so it is parsed twice.
                            ds = objTDll.FnXMLToDS(StrLclRet(1))
                            ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                            Dim dsStatus As New DataSet
                            ' When the status fetch returns "1", the edit status, last modifier
                            ' and last modified date are copied into the environment for the
                            ' screen.
                            StrLclRet = ObjDAl.FnFetchRecStatus(strUniqId, strMainval)
                            If StrLclRet(0) = "1" Then
                                dsStatus = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            ' The status fetch overwrote index 0, so the success status is set
                            ' again.
                            StrLclRet(0) = "-1"
                            ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar,
                                                                strMode, StrBrId, "N", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Exit Select
                        Else
                            StrLclRet = ObjDAl.FnSelect(strUniqId, strMainval, ds)
                            If StrLclRet(0) <> "-1" Then
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, StrLclRet(1), "Validation", objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                                Exit Select
                            End If
                            Dim dsStatus As New DataSet
                            StrLclRet = ObjDAl.FnFetchRecStatus(strUniqId, strMainval)
                            If StrLclRet(0) = "1" Then
                                dsStatus = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            ' Reset for the same reason: the status fetch replaced the array.
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Exit Select
                        End If
                    End If
                Case "U"
                    StrLclRet = objuna.FnGETUnAuth(strUniqId, strPKID)
                    ' Same nested layout as the unauthorized fetch in M mode: the outer XML, then
                    ' the screen XML in the first cell.
                    ds = objTDll.FnXMLToDS(StrLclRet(1))
                    ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
            
                    ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode,
                                                        StrBrId, "N", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Exit Select
                Case "V"
                    StrLclRet = ObjDAl.FnGetView(strUniqId, strMainval, ds)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, StrLclRet(1), "Validation", objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                    Exit Select
                Case "G"
                    ' The draft row keeps the saved screen XML in its XmlStr column.
                    StrLclRet = objdraft.FnGetDraft(strUniqId, strPKID)
                    ds = objTDll.FnXMLToDS(StrLclRet(1))
                    ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    ' The draft's own key is written back to the control table, so saving this
                    ' draft again with NF/GF passes it to FnDraftConf as strPKID.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Case "H"
                    Dim dttxn As New DataTable
                    StrLclRet = ObjDAl.FnSelectHistory(strUniqId, strPKID, ds)
                    If StrLclRet(0) = "-1" Then
                        ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar,
                                                            strMode, StrBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' Any result other than "-1" is reported as "0".
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
            End Select
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(strUniqId)
            Throw ex
        End Try
    End Function

#End Region

#Region "Function DeleteFromDB "

    '''<summary>
    ''' Function to delete a record.
    ''' </summary>
    ''' <param name="strXml">Xmlstring to be delete.<br />
    ''' <param name="allowoverride ">allowoverride is boolean value to allow override.
    ''' Default it is false, If it is true then allow object to overwrite the data.</param>
    ''' <returns>Object.Create connection string with database.<br />
    ''' Use the query.If find all constraint records and store resultset in array have length 1.
    ''' If true then returns string array which contains value at index0
    ''' If failure, it return -1,
    ''' If successfully data is updated return 0.!</returns>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean)

        Try
            FnAssgnEnvVar(strXml, ColnEntVar, ds)
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            objtxn.FuncBeginTransaction(strUniqId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZED)
            ' Pending unauthorized copies are removed first. Only when that returns "-1" is the
            ' live record deleted.
            StrLclRet = objuna.FnDelUnAuthRecs(strUniqId, strMenuId, strMainval, strlang)
            If StrLclRet(0) = "-1" Then
                StrLclRet = ObjDAl.FnDelete(strUniqId, strMainval)
                If StrLclRet(0) = "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Else
                StrLclRet(0) = "0"
                ' Index 1 of the failed call carries the message that is returned to the screen.
                strErrMsg = StrLclRet(1)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            ' The delete commits only on "-1", so a refused delete leaves the pending copies in
            ' place.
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
        Finally
            ' Finally also runs after the catch, so the connection is closed when an exception is
            ' rethrown.
            objtxn.FuncCloseConnection(strUniqId)
        End Try
    End Function
#End Region

#Region "Function InitPage "
    ''' <summary>
    ''' Function to assign value add,modify, Delete, fetch.
    ''' </summary>
    ''' <param name="strXml">XmlString   to be assign.<br />
    ''' <param name="allowoverride ">allowoverride is boolean value to allow override.
    ''' Default it is false, If it is true then allow object to overwrite the data.</param>
    ''' <returns>string 2 array.It is used to assign value with different mode.<br />
    ''' Returns string array which contains value at index0<br />
    ''' If it is add mode     value is -1<br />
    ''' if it is modify mode value is -1<br />
    ''' if it is delete mode value is 0</returns>
    Public Function FnInitPage(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Try
            ' Sets the dataset name before the parse fills the dataset.
            ds.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' tblControl must already have a row. It receives the operating branch of the session.
            ds.Tables("tblControl").Rows(0).Item("OprBrId") = StrBrId
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
            ' Page setup touches no database and always reports "-1".
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return StrLclRet
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Function CallFrmUIEvent "
    ''' <summary>
    ''' Generic function to handle the events of the controls and doing the tasks
    ''' like add values to comboboxes, assign data to controls, enabling and 
    ''' disabling of controls.
    ''' </summary>
    ''' <param name="xmlstr">Xml string as the input or the output.<br />
    ''' <param name="ctlName ">ctlname is used for the control they want to work on.</param>
    ''' <param name="EventName">eventname is used for the task which they want 
    ''' to perform on that control.</param>
    ''' <param name="allowoverride ">allowoverride is boolean value to allow override.
    ''' Default it is false, If it is true then allow object to overwrite the data.</param>
    ''' <returns>string array which contains value at index0
    ''' If form is not loaded returns an value -1<br />
    ''' If form loaded returns an value-1<br />
    ''' If sucessfully returned original string value, returns 0</returns>
    ''' <remarks>Form Load function can return the following values:<br />
    ''' -1 - No error<br />
    ''' 0 - Validation error, proceed with default message<br />
    ''' >0 - Validation error, display the message corresponding to the number.<br />
    ''' Value Changed function can return the following values:<br />
    ''' -1 - No error<br />
    ''' 0 - Validation error, proceed with default message<br />
    ''' >0 - Validation error, display the message corresponding to the number.<br />
    ''' !</remarks>

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctlName As String, ByVal EventName As String, ByVal allowoverride As Boolean)

    End Function
#End Region

#End Region

End Class
'---------------------End Of Program------------------------------'
