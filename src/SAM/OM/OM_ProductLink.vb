' Serves a screen that keeps records keyed by PrdId, each linked to a GLHeadId, and loads, saves,
' drafts, deletes, approves and rejects them. Each public entry point takes the screen XML and
' splits it with FuncGetXMLString into a header collection of ev* values and a DataSet, acts on
' the operation tag, and builds the reply with FuncSetXMLString. Results are string arrays whose
' element 0 is "-1" for success and "0" (or another code) for failure, and whose element 1 holds
' the reply XML. FnSetToDB and FnDeleteFrmDB run their work inside one transaction keyed by a
' UniqueId. The helpers from FnInsert onward read the fields that FnSetToDB fills, so they depend
' on it having run first.
Imports BL = WELNONO.SAM.BL
Imports DAL = WELNONO.SAM.DAL
Imports TDAL = WELNONO.DAL_WELNONO

Imports WELNONOFRW
Imports WELNONOFRW.FRW


Namespace SAM.OM
Partial Public Class OM_ProductLink
    ''' <summary>
    ''' Column name used to read the product key from the first row of the first detail table, in
    ''' every path that needs that key.
    ''' </summary>
    Private ReadOnly KeyField1 As String = "PrdId"
    ''' <summary>
    ''' The fields from here to ErrorFlag are filled by the entry points, mostly FnSetToDB, from
    ''' header values and then read by the helper methods, so one instance carries the state of one
    ''' request at a time.
    ''' </summary>
    Private StrMsgId As String
    Private strPKID As String
    Private StrMnuId As String
    Private StrScrId As String
    Private StrCtdBy As String
    Private StrCtdDt As String
    Private StrBrId As String
    Private Operation As String
    ''' <summary>
    ''' Every data call in FnSetToDB and its helpers receives this value, so they all use the
    ''' connection and transaction opened under it.
    ''' </summary>
    Private UniqueId As String
    Private ConStr As String
    Private StrLang As String
    Private XMLString As String
    Private strerrmsg As String
    ''' <summary>
    ''' FnSetToDB resets it to 0 and only FnInsert sets it to 1; FnSetToDB commits while it is 0 and
    ''' rolls back otherwise.
    ''' </summary>
    Private ErrorFlag As String
    ''' <summary>
    ''' Three elements (indexes 0 to 2) returned by FnSetToDB: element 0 is the status code and
    ''' element 1 the reply XML.
    ''' </summary>
    Private ReturnString(2) As String
    Private _ScrXmlCaption As String
    Private _ScrXmlSchema As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Detail DataSet filled by FnSetToDB; FnInsert, FnUpdate, FnInsertDraft and FnReject read or
    ''' serialise it, so it must be filled before they run.
    ''' </summary>
    Private Detailds As New DataSet()
    ''' <summary>
    ''' Header collections produced by FuncGetXMLString; the ev* values are read from them, and
    ''' FnFetchFrmDB writes status entries back into them before the reply is built.
    ''' </summary>
    Private HeaderCol() As Collection

    Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objBbkConfig As New FRW.CBS_Config.CBS_Config
    Private ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    Private ObjtDll As New TTDeveloper.StrManip
    Private objDrft As New TTDraft.DAL_Draft()
    Private objAuth As New TTUnAuthorized.TTUnAuthorized()
    Private ObjDal As New DAL.ClsDAL_ProductLink

    ''' <summary>
    ''' Screen DataSet shared by FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent; FnApprove also
    ''' overwrites it when it unpacks the approved record.
    ''' </summary>
    Private Ds As New DataSet()


#Region "Variable Initializatio"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' Read by FnInsert: when it is not empty, the unauthorised store is queried before the
    ''' unauthorised copy is inserted.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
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
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied onto the business and data objects,
    ''' so it must be set before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Prepares the initial page. It parses the XML into a local DataSet named DETAIL, copies the
    ''' header's evBrId into the BrId column of the first TBLCONTROL row, and returns "-1" with the
    ''' rebuilt XML. The local Ds hides the class field, so StrBrId is the only shared state this
    ''' method changes.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()

        Dim Ds As New DataSet
        Dim Cols() As Collection
        Dim ObjXmlMessage As New FRW.TTXMLMessage.clsXMLMessage()
        Dim ErrMsg As String

        Try
            Dim strReturn(2) As String

            Ds.DataSetName = "DETAIL"
            ObjXmlMessage.FuncGetXMLString(strXml, Cols, Ds, ErrMsg, ScrXmlSchema)

            StrBrId = objWELNONOGEN.FnRtnEntColValue(Cols, "evBrId")
            ' Needs a TBLCONTROL table with at least one row; if it is absent, the indexer throws
            ' and the exception is rethrown.
            Ds.Tables("TBLCONTROL").Rows(0)("BrId") = StrBrId

            strReturn(0) = "-1"
            strReturn(1) = ObjXmlMessage.FuncSetXMLString(Cols, Ds, ErrMsg)
            Return strReturn
        Catch ex As Exception
            Throw
        Finally
            Ds = Nothing
            Cols = Nothing
            ObjXmlMessage = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Entry point for saving. It fills the shared header fields and Detailds, opens a connection
    ''' and a read-uncommitted transaction under UniqueId, dispatches on the operation tag, and then
    ''' commits or rolls back. When validation fails it returns early with "0" and the message XML;
    ''' the Finally block closes the connection on every exit, including those early returns.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            Dim ObjBL As New BL.BL_ProductLink
            Dim PrdId As String
            Dim UserDt As String


            ' Reset so that a failure flag left by an earlier call on the same instance cannot
            ' force a rollback.
            ErrorFlag = 0
            XMLString = strXml

            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Detailds, strerrmsg, ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            UserDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' PrdId comes from the detail row, while strPKID comes from HDU_PK_ID in the control
            ' row; FnDraftConfirm deletes the draft by strPKID.
            PrdId = Detailds.Tables(0).Rows(0)(KeyField1)
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Example: screen "S1", user "U1" and evDateTime "T1" give "S1U1T1". The fetch, delete
            ' and event methods build their id from the menu id instead.
            UniqueId = StrScrId & StrCtdBy & UserDt

            ConStr = objBbkConfig.GetCnStr

            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommited)


            ' Default success code; each branch below overwrites it.
            ReturnString(0) = "-1"
            'This function handles all the functional part
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            ' For new and draft-confirm saves, processing continues only when FnChkPrd returns
            ' "0". A "-1" result is turned into failure "0" together with the check's message. The
            ' modify branch accepts the opposite code.
            If Operation = "NC" Then
                'Function for the New Confirm
                ReturnString = ObjBL.FnChkPrd(UniqueId, PrdId, strerrmsg, StrLang)
                If ReturnString(0) = "-1" Then
                    ReturnString(0) = "0"
                    strerrmsg = ReturnString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                    FnSetToDB = ReturnString
                    Exit Function
                ElseIf ReturnString(0) = "0" Then
                    ' Grid validation receives the whole detail DataSet as XML; a "0" result
                    ' aborts with its message, and any other code goes on to the write.
                    ReturnString = ObjBL.FnGridValidation(UniqueId, PrdId, ObjtDll.FnDSToXML(Detailds), strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        FnSetToDB = ReturnString
                        Exit Function
                    Else
                        FnInsert()


                        ' FnInsert reports failure only through ErrorFlag, so the success message
                        ' P006 is added only when the flag is still 0.
                        If ErrorFlag = 0 Then
                            ReturnString(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")
                        Else
                            ReturnString(0) = "0"
                        End If
                    End If
                End If


            ElseIf Operation = "MC" Then
                'Function for the Update Confirm
                ReturnString = ObjBL.FnChkPrd(UniqueId, PrdId, strerrmsg, StrLang)
                ' Modify needs the opposite FnChkPrd outcome: "0" aborts with the returned
                ' message, and "-1" continues.
                If ReturnString(0) = "0" Then
                    ReturnString(0) = "0"
                    strerrmsg = ReturnString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                    FnSetToDB = ReturnString
                    Exit Function
                ElseIf ReturnString(0) = "-1" Then
                    ReturnString = ObjBL.FnGridValidation(UniqueId, PrdId, ObjtDll.FnDSToXML(Detailds), strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        FnSetToDB = ReturnString
                        Exit Function
                    Else
                        FnUpdate()

                        ' FnUpdate returns no failure signal, so P001 and "-1" are returned
                        ' whenever it does not throw.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", ObjtDll.FNReadResource("P001", StrLang, "MSG"), "")
                        ReturnString(0) = "-1"
                    End If
                End If


            ElseIf Operation = "GC" Then
                'Function for the Draft Confirm
                ReturnString = ObjBL.FnChkPrd(UniqueId, PrdId, strerrmsg, StrLang)
                If ReturnString(0) = "-1" Then
                    ReturnString(0) = "0"
                    strerrmsg = ReturnString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                    FnSetToDB = ReturnString
                    Exit Function
                ElseIf ReturnString(0) = "0" Then
                    ReturnString = ObjBL.FnGridValidation(UniqueId, PrdId, ObjtDll.FnDSToXML(Detailds), strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        FnSetToDB = ReturnString
                        Exit Function
                    Else
                        ' ReturnString(0) is set to "-1" here whatever happens, while the commit
                        ' or rollback below still follows the ErrorFlag left by the FnInsert
                        ' inside FnDraftConfirm.
                        FnDraftConfirm()


                        ReturnString(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")
                    End If
                End If
            ElseIf Operation = "NF" Then
                'Function for the Save
                FnInsertDraft()

                ' A draft save skips FnChkPrd and grid validation, and ReturnString(0) keeps the
                ' "-1" set before the dispatch.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")

            ElseIf Operation = "GF" Then
                'Function for the Update Save
                FnUpdateDraft()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")

            ElseIf Operation = "R" Then
                'Function for the Reject
                FnReject()


            ElseIf Operation = "A" Then
                'Function for the Approve
                FnApprove()
            End If

            ' ErrorFlag is set to 1 only by FnInsert when the detail or unauthorised insert fails. The update,
            ' reject, approve and draft paths do not change it, so they commit unless an exception
            ' is raised.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If

            ' The reply is built from the header and detail as they now stand and carries every
            ' message appended along the way.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)

            FnSetToDB = ReturnString
            Exit Function
        Catch ex As Exception
            ' Any exception rolls back the transaction under UniqueId and is rethrown; the Finally
            ' block still closes the connection.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function
    ''' <summary>
    ''' Loads data for the screen according to evOprtnTag. It uses a local connection with no
    ''' transaction, and a UniqueId built as evMnuId &amp; evUsrId &amp; evDateTime. The record key
    ''' is read from SAM_tPrdGlLnk, while the draft, unauthorised and history lookups use HDU_PK_ID.
    ''' Any tag other than M, N, G, U, H or V leaves the result unassigned, so Nothing is returned.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Dim ConStr As String
        Dim PrdId As String
        Dim Opr As String
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Dim BkDL As New TDAL.clsWELNONO
        Dim ObjBL As New BL.BL_ProductLink

        Dim ObjDraft As New TTDraft.DAL_Draft()
        Dim UserDetails As String
        Dim StrUserId As String
        Dim UniqueId As String

        Dim UserId As String
        Dim MnuId As String
        Dim LogDt As String
        Dim ReturnRes(2) As String

        Try
            Dim strReturn(2) As String
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, ScrXmlSchema)
            Opr = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ' This HDU_PK_ID value is the key for the G, U and H branches.
            PrdId = Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ConStr = objBbkConfig.GetCnStr
            MnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            UserId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            LogDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            UserDetails = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            UniqueId = MnuId & UserId & UserDetails
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            'Initilaise the DataObject
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' Initialises the unauthorised-record component before any of its lookups run.
            objAuth.FuncInitComp()

            StrUserId = Ds.Tables("SAM_tPrdGlLnk").Rows(0)(KeyField1)

            'This function handles all the functional part
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            ' Modify load: if FnChkPrd returns "0", the check's message is returned. Otherwise a
            ' pending unauthorised copy takes precedence over the stored record.
            If Opr = "M" Then

                strReturn = ObjBL.FnChkPrd(UniqueId, StrUserId, strerrmsg, StrLang)
                If strReturn(0) = "0" Then
                    strerrmsg = strReturn(1)
                    strReturn(0) = "0"
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                Else

                    'Check unauthorised status
                    strReturn = objAuth.FnFetchFrmUnAuth(UniqueId, MnuId, StrUserId, StrBrId)
                    ' Code "6" from the unauthorised lookup is answered with message P010, and the
                    ' screen data is left unchanged.
                    If strReturn(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", ObjtDll.FNReadResource("P010", StrLang, "MSG"), "")
                        strReturn(1) = strerrmsg
                        strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        ' Any code other than "0" and "6" means a pending copy exists. Its header
                        ' status values are copied into HeaderCol, and its saved screen XML
                        ' replaces Ds.
                        If strReturn(0) <> "0" Then
                            Dim DsStatus As DataSet
                            ReturnRes = ObjDal.FuncGetheadStatus(UniqueId, StrUserId)
                            If ReturnRes(0) = "-1" Then
                                DsStatus = New DataSet()
                                DsStatus = ObjtDll.FnXMLToDS(ReturnRes(1), "")
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsStatus.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsStatus.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsStatus.Tables(0).Rows(0)("LstModDt"))
                                DsStatus = Nothing
                            End If
                            ' The returned XML parses into a DataSet whose first row holds the
                            ' saved screen XML in its XmlStr column, and that XML is then parsed a
                            ' second time.
                            Ds = ObjtDll.FnXMLToDS(strReturn(1), "")
                            Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")

                            BkDL.FnReturnRecStatusEnt(UniqueId, StrLang, MnuId, StrUserId, HeaderCol, Opr, StrBrId, "N", "N")
                            ' strReturn(0) keeps the code returned by FnFetchFrmUnAuth here and is
                            ' not set to "-1".
                            strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Else
                            ' Code "0" means there is no pending copy, so the stored grid from
                            ' FnSelect goes into TBLCONTROL.DataGrid_GrdXml.
                            strReturn = ObjDal.FnSelect(UniqueId, StrUserId)
                            Ds.Tables("TBLCONTROL").Rows(0)("DataGrid_GrdXml") = strReturn(1)
                            strReturn(0) = "-1"
                            strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        End If
                    End If
                End If

                FnFetchFrmDB = strReturn
                Exit Function

            ElseIf Opr = "N" Then
                ' New entry: "-1" from FnChkPrd becomes failure "0" with its message, and "0"
                ' returns the screen unchanged as success. Any other code falls out of the If
                ' chain, and the function returns Nothing.
                strReturn = ObjBL.FnChkPrd(UniqueId, StrUserId, strerrmsg, StrLang)
                If strReturn(0) = "-1" Then
                    strReturn(0) = "0"
                    strerrmsg = strReturn(1)
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    FnFetchFrmDB = strReturn
                    Exit Function
                ElseIf strReturn(0) = "0" Then
                    strReturn(0) = "-1"
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    FnFetchFrmDB = strReturn
                    Exit Function
                End If

            ElseIf Opr = "G" Then
                ' Draft load: the draft found by HDU_PK_ID is unwrapped twice in the same way as
                ' above. The key is then written back into the restored TBLCONTROLDEF row.
                strReturn = ObjDraft.FnGetDraft(UniqueId, PrdId)
                Ds = ObjtDll.FnXMLToDS(strReturn(1), "")
                Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = PrdId
                strReturn(0) = "-1"
                strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                FnFetchFrmDB = strReturn
                Exit Function
            ElseIf Opr = "U" Then
                ' Unauthorised view: the pending copy is fetched by HDU_PK_ID without checking its
                ' status code and unwrapped twice. FnReturnRecStatusEnt then fills the header
                ' status entries before the reply is built.
                strReturn = objAuth.FnGETUnAuth(UniqueId, PrdId)
                Ds = ObjtDll.FnXMLToDS(strReturn(1), "")
                Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                BkDL.FnReturnRecStatusEnt(UniqueId, StrLang, MnuId, StrUserId, HeaderCol, Opr, StrBrId, "N", "N")
                strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                FnFetchFrmDB = strReturn
                Exit Function

            ElseIf Opr = "H" Then
                Dim ChildDs As New DataSet
                Dim returndsh(2) As String
                ' History: the FnSelect_H grid goes into DataGrid_GrdXml only when that call
                ' returns "-1". The reply is rebuilt after FnReturnRecStatusEnt, and "-1" is
                ' returned in every case.
                returndsh = ObjDal.FnSelect_H(UniqueId, PrdId)
                If returndsh(0) = "-1" Then

                    Ds.Tables("TBLCONTROL").Rows(0)("DataGrid_GrdXml") = returndsh(1)
                    strReturn(0) = "-1"
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                End If

                BkDL.FnReturnRecStatusEnt(UniqueId, StrLang, MnuId, StrUserId, HeaderCol, Opr, StrBrId, "N", "N")
                strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                strReturn(0) = "-1"
                FnFetchFrmDB = strReturn
                Exit Function

            ElseIf Opr = "V" Then
                ' View: "0" from FnChkPrd aborts with its message. Otherwise FnViewSelect supplies
                ' the grid, and any failure from it is reported as "0" with its own message.
                strReturn = ObjBL.FnChkPrd(UniqueId, StrUserId, strerrmsg, StrLang) 'Check if it exists
                If strReturn(0) = "0" Then
                    strerrmsg = strReturn(1)
                    strReturn(0) = "0"
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    strReturn = ObjDal.FnViewSelect(UniqueId, StrUserId, strerrmsg, StrLang)
                    If strReturn(0) = "-1" Then
                        Ds.Tables("TBLCONTROL").Rows(0)("DataGrid_GrdXml") = strReturn(1)

                        strReturn(0) = "-1"
                        strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        strReturn(0) = "0"
                        strerrmsg = strReturn(1)
                        strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If
                FnFetchFrmDB = strReturn
                Exit Function

            End If
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the early returns inside each branch.
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record with key PrdId inside a read-uncommitted transaction. Pending
    ''' unauthorised records are removed first, and the main delete runs only when that step returns
    ''' "-1". The status and message follow whichever step ran last: P002 on success, otherwise "0"
    ''' with that step's own message text.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim PrdId As String
        Dim dsIVl As New DataSet()
        Dim Cols() As Collection
        Dim UserDt As String
        Dim ConStr As String
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Dim BkDL As New TDAL.clsWELNONO
        Dim Op As String
        Dim Mnu As String
        Dim ObjUnAuth As New TTUnAuthorized.TTUnAuthorized()
        Dim BrId As String
        Dim User As String
        Dim LogDt As String
        Dim UniqueId As String


        Try
            Dim strReturn(2) As String
            ' Fills the shared Ds field, not a local DataSet.
            objXMLMsg.FuncGetXMLString(strXml, Cols, Ds, strerrmsg, ScrXmlSchema)

            Op = objWELNONOGEN.FnRtnEntColValue(Cols, "evOprtnTag")
            ConStr = objBbkConfig.GetCnStr
            Mnu = objWELNONOGEN.FnRtnEntColValue(Cols, "evMnuId")
            User = objWELNONOGEN.FnRtnEntColValue(Cols, "evUsrId")
            LogDt = objWELNONOGEN.FnRtnEntColValue(Cols, "evLogDt")
            BrId = objWELNONOGEN.FnRtnEntColValue(Cols, "evBrId")
            UserDt = objWELNONOGEN.FnRtnEntColValue(Cols, "evDateTime")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(Cols, "evScrId")

            UniqueId = Mnu & User & UserDt

            StrLang = objWELNONOGEN.FnRtnEntColValue(Cols, "evUsrBrwLang")
            PrdId = Ds.Tables(0).Rows(0)(KeyField1)

            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommited)

            ObjDal.ScrXmlSchema = ScrXmlSchema
            Dim DelFailed As Boolean = False
            ' The unauthorised cleanup runs before the main delete, and a failure here skips the
            ' main delete entirely.
            strReturn = ObjUnAuth.FnDelUnAuthRecs(UniqueId, Mnu, PrdId, BrId)
            If strReturn(0) = "-1" Then
                strReturn = ObjDal.FnDelete(UniqueId, PrdId)
                DelFailed = (strReturn(0) <> "-1")
            End If
            If strReturn(0) = "-1" Then
                strReturn(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", ObjtDll.FNReadResource("P002", StrLang, "MSG"), "")
                strReturn(1) = objXMLMsg.FuncSetXMLString(Cols, Ds, strerrmsg)

            Else
                strReturn(0) = "0"
                strerrmsg = strReturn(1)
                strReturn(1) = objXMLMsg.FuncSetXMLString(Cols, Ds, strerrmsg)
            End If
            ' The commit runs on both branches unless the main-table delete fails. An exception
            ' also rolls back, and that exception is rethrown.
            If DelFailed Then
                ObjDB.FuncRollbackTransaction(UniqueId)
            Else
                ObjDB.FuncCommitTransaction(UniqueId)
            End If
            FnDeleteFrmDB = strReturn

        Catch ex As Exception
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

    End Function
    ''' <summary>
    ''' Handles client control events. Only TextChanged on TXTGLHeadId is acted on; any other
    ''' control or event returns "-1" with the request XML echoed back. No transaction is opened.
    ''' With no declared return type, the string array is returned as Object.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strxml As String, ByVal ctrlname As String, ByVal Eventname As String)
        Dim GLheadid As String
        Dim Opr As String
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Dim BkDL As New TDAL.clsWELNONO
        Dim ObjBL As New BL.BL_ProductLink
        Dim ViewDir As String
        Dim ObjDraft As New TTDraft.DAL_Draft()
        Dim DsHead As New DataSet
        Dim ConStr As String
        Dim UserDetails As String
        Dim StrUserId As String
        Dim UserId As String
        Dim UniqueId As String
        Dim MnuId As String
        Dim LogDt As String

        Try
            Dim strReturn(2) As String
            objXMLMsg.FuncGetXMLString(strxml, HeaderCol, Ds, strerrmsg, ScrXmlSchema)
            Opr = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ConStr = objBbkConfig.GetCnStr
            MnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            UserId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            LogDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            UserDetails = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            UniqueId = MnuId & UserId & UserDetails
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            'Initilaise the DataObject 
            GLheadid = Ds.Tables("SAM_tPrdGlLnk").Rows(0)("GLHeadId")
            ObjDB.FuncCreateConnection(UniqueId, ConStr)

            ObjDal.ScrXmlCaption = ScrXmlCaption
            ObjDal.ScrXmlSchema = ScrXmlSchema
            If ctrlname = "TXTGLHeadId" And Eventname = "TextChanged" Then
                ' The lookup runs even for an empty id. Its result is tested first, so a
                ' successful lookup takes precedence over the empty-id case.
                strReturn = ObjDal.FnGetHeadDetails(UniqueId, GLheadid, strerrmsg, StrLang)
                If strReturn(0) = "-1" Then
                    DsHead = ObjtDll.FnXMLToDS(strReturn(1), "")
                    Ds.Tables("SAM_tPrdGlLnk").Rows(0)("HeadName") = DsHead.Tables(0).Rows(0)("HeadName")
                    Ds.Tables("SAM_tPrdGlLnk").Rows(0)("CyId") = DsHead.Tables(0).Rows(0)("CyId")
                    strReturn(0) = "-1"
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                ElseIf Len(GLheadid) = 0 Then
                    strReturn(0) = "-1"
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    ' A non-empty id that is not found blanks HeadName and CyId and returns "0"
                    ' with the lookup's message.
                    Ds.Tables("SAM_tPrdGlLnk").Rows(0)("HeadName") = ""
                    Ds.Tables("SAM_tPrdGlLnk").Rows(0)("CyId") = ""
                    strReturn(0) = "0"
                    strerrmsg = strReturn(1)
                    strReturn(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                End If
            Else
                strReturn(0) = "-1"
                strReturn(1) = strxml
            End If
            FnCallFrmUIEvent = strReturn
        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Inserts the detail record for the NC path of FnSetToDB and for FnDraftConfirm, using the
    ''' shared fields and the UniqueId transaction. When FnChkApprv returns "0", the status comes
    ''' from FnIsHistory and nothing else is written. Otherwise status "N" is stored, and the detail
    ''' XML is also inserted into the unauthorised store. A failure of either insert sets ErrorFlag
    ''' to 1.
    ''' </summary>
    Public Function FnInsert() As String

        Try
            Dim StrRes(2) As String
            Dim StrStatus As String
            Dim ReturnUnAuthstr(2) As String
            Dim StrNewStatus As String
            Dim StrDetails As String
            Dim StrPrdId As String
            Dim StrPChk(3) As String


            StrDetails = ObjtDll.FnDSToXML(Detailds)
            StrPrdId = Detailds.Tables(0).Rows(0)(KeyField1)

            StrPChk = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If StrPChk(0) = "0" Then
                StrStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                StrStatus = "N"
            End If


            ' A "0" from the data-layer insert marks failure; any other code is treated as
            ' success.
            StrRes = ObjDal.FnInsert(UniqueId, StrDetails, StrScrId, StrStatus, StrCtdBy, StrCtdDt)
            If StrRes(0) = "0" Then

                ErrorFlag = 1
            Else
                ' The unauthorised copy is written only when the approval check returned a
                ' non-zero code, matching the "N" status chosen above.
                If StrPChk(0) <> "0" Then
                    If _ParentMnuId <> "" Then
                        ' Both outcomes of this lookup lead to the same FnInsertUnAuth call.
                        ReturnUnAuthstr = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId)
                        If ReturnUnAuthstr(0) = "0" Then
                            ReturnUnAuthstr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId, "", StrCtdBy, StrCtdDt, StrDetails)
                            If ReturnUnAuthstr(0) <> "-1" Then
                                StrNewStatus = "0"
                            End If
                        Else
                            ReturnUnAuthstr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId, "", StrCtdBy, StrCtdDt, StrDetails)
                            If ReturnUnAuthstr(0) <> "-1" Then
                                StrNewStatus = "0"
                            End If
                        End If
                    Else

                        ReturnUnAuthstr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId, "", StrCtdBy, StrCtdDt, StrDetails)

                        If ReturnUnAuthstr(0) <> "-1" Then
                            StrNewStatus = "0"
                        End If
                    End If
                    ' StrNewStatus is set only after a failed unauthorised insert; otherwise it
                    ' stays Nothing and this test is false.
                    If StrNewStatus = "0" Then
                        ErrorFlag = 1
                    End If

                End If
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Modifies the record for the MC path. If FnChkApprv returns a non-zero code, the pending
    ''' unauthorised copy is inserted when the lookup returns "0" and updated otherwise. The main
    ''' row is then updated with status "N" and flag "Y"; in the other case it gets the FnIsHistory
    ''' status and "N". The data-call results are not examined, so FnSetToDB learns of failure only
    ''' through exceptions.
    ''' </summary>
    Public Function FnUpdate() As String

        Try
            Dim StrStatus As String
            Dim StrDetails As String
            Dim StrPrdId As String
            Dim StrPChk(3) As String
            Dim ReturnUnAuthstr() As String

            ' FnIsHistory is always called, but on the approval path its value is replaced by "N".
            StrStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrDetails = ObjtDll.FnDSToXML(Detailds)
            StrPrdId = Detailds.Tables(0).Rows(0)(KeyField1)

            StrPChk = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If StrPChk(0) <> "0" Then

                ReturnUnAuthstr = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId)
                If ReturnUnAuthstr(0) = "0" Then
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId, "", StrCtdBy, StrCtdDt, StrDetails)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId, "", StrDetails, StrCtdBy, StrCtdDt)
                End If
                StrStatus = "N"
                ObjDal.FnUpdate(UniqueId, StrDetails, StrScrId, StrStatus, StrCtdBy, StrCtdDt, Operation, "Y")
            Else

                ObjDal.FnUpdate(UniqueId, StrDetails, StrScrId, StrStatus, StrCtdBy, StrCtdDt, Operation, "N")

            End If



        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Turns a draft into a record: FnInsert runs first, then the draft keyed by strPKID is
    ''' deleted, both under the same UniqueId.
    ''' </summary>
    Public Function FnDraftConfirm() As String

        FnInsert()
        objDrft.FnDeleteDraft(UniqueId, strPKID)

    End Function
    ''' <summary>
    ''' Saves the screen as a draft: any draft with the same HDU_PK_ID is deleted, then a new one is
    ''' inserted holding the full detail XML. The third argument passed to FnInsertDraft is the
    ''' PrdId value held in StrStatus.
    ''' </summary>
    Public Function FnInsertDraft() As String

        Dim strReturn(3) As String
        Dim StrUserId As String
        Dim StrStatus As String

        StrUserId = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        StrStatus = Detailds.Tables(0).Rows(0)(KeyField1)
        objDrft.FnDeleteDraft(UniqueId, StrUserId)
        strReturn = objDrft.FnInsertDraft(UniqueId, StrMnuId, StrStatus, StrBrId, "", ObjtDll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)


    End Function
    ''' <summary>
    ''' The GF path reuses the delete-then-insert of FnInsertDraft.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        FnInsertDraft()

    End Function
    ''' <summary>
    ''' Delegates the same way as FnUpdateDraft; FnSetToDB calls FnUpdateDraft, not this method.
    ''' </summary>
    Public Function FnDraftUpdate() As String
        FnInsertDraft()

    End Function
    ''' <summary>
    ''' Rejects the pending change. It calls objAuth.FnReject, updates the main record from the
    ''' current detail XML with the FnIsHistory status and flag "N", and then deletes the
    ''' unauthorised copy. Only the FnUpdate result picks the message, P004 when it returns "-1" and
    ''' E001 otherwise. The message text is read for "en-US" rather than StrLang.
    ''' </summary>
    Public Function FnReject() As String
        Dim ReturnReject(3) As String
        Dim StrStatus As String
        Dim StrPrdId As String

        StrPrdId = Detailds.Tables(0).Rows(0)(KeyField1)
        StrStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        ReturnReject = objAuth.FnReject(UniqueId, StrMnuId, StrPrdId, StrBrId)
        ReturnReject = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Detailds), StrScrId, StrStatus, StrCtdBy, StrCtdDt, Operation, "N")
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId)
        If ReturnReject(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
        End If
        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

    End Function
    ''' <summary>
    ''' Approves the pending change; the code returned by objAuth.FnApprove selects both the action
    ''' taken and the message.
    ''' </summary>
    Public Function FnApprove() As String

        Try
            Dim ReturnApprove(3) As String
            Dim StrStatus As String
            Dim intapprove As Integer
            Dim StrPrdId As String

            StrPrdId = Detailds.Tables(0).Rows(0)(KeyField1)
            StrStatus = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ReturnApprove = objAuth.FnApprove(UniqueId, StrMnuId, StrPrdId, StrBrId, StrCtdBy, StrCtdDt)

            ' Code "1": the returned XML is unwrapped twice, because its first cell holds the
            ' inner XML. The result is written to the main record with flag "N", and the
            ' unauthorised copy is deleted. The message is P003 when the update returns "-1" and
            ' E014 otherwise.
            If ReturnApprove(0) = "1" Then
                Ds = ObjtDll.FnXMLToDS(ReturnApprove(1), "")
                Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)(0), "")
                ReturnApprove = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Ds), StrScrId, StrStatus, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrPrdId, StrBrId)
                If ReturnApprove(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            ElseIf ReturnApprove(0) = "2" Then
                StrMsgId = "P003"
                ReturnApprove(0) = "-1"
            ElseIf ReturnApprove(0) = "3" Then
                StrMsgId = "P007"
            ElseIf ReturnApprove(0) = "4" Then
                StrMsgId = "P008"
            ElseIf ReturnApprove(0) = "5" Then
                StrMsgId = "P007"
            End If

            ' The message text is read for "en-US", whatever the user's language.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
End Namespace
