Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Namespace SAM.OM
Partial Public Class OM_SAMSequenceCreator
    Dim OBjBL As New WELNONO.SAM.BL.BL_SAMSequenceCreator
    Dim StrMsgId As String
    Dim strPKID As String
    Dim StrMnuId As String
    Dim StrScrId As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Dim StrBrId As String
    Dim Operation As String
    Dim UniqueId As String
    Dim ConStr As String
    Dim StrLang As String
    Dim XMLString As String
    Dim strerrmsg As String
    Dim ErrorFlag As String
    Dim ReturnString(2) As String
    Private _ScrXmlCaption As String
    Private _ScrXmlSchema As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim Detailds As New DataSet
    Dim HeaderCol() As Collection
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim ObjtDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjDal As New WELNONO.SAM.DAL.DAL_SAMSequenceCreator
    Dim Ds As New DataSet
    ''' <summary>
    ''' Used to hold info about the form which calls this form
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Used to hold info about the form which calls this form
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Used to hold info about the form which calls this form
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' This allow us to input the form name like Customer Registration
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    '''  This allow us to input XML Schema of screen
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the initial screen payload without touching the database. The XML is parsed against
    ''' _ScrXmlSchema, the user's branch from the evBrId header entry is stamped into the OprBrID
    ''' column of the first TBLCONTROL row, and the XML is rebuilt from the same header and dataset.
    ''' The status slot is always "-1", the success code used throughout this class; any parse or
    ''' lookup failure surfaces as an exception rethrown to the caller.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim Ds As New DataSet
        Dim HeaderCol() As Collection
        Dim objXmlMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim strerrmsg As String
        Try
            Dim strSuccess(2) As String
            Ds.DataSetName = "DETAIL"

            ''''''''''''''''''''''''''''''''''
            '''STEP 1:Get XML Data from User
            ''''''''''''''''''''''''''''''''''
            objXmlMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)

            ' TBLCONTROL must exist in the parsed dataset with at least one row, otherwise Rows(0)
            ' throws before any XML is returned.
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            Ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrBrId

            strSuccess(0) = "-1"
            strSuccess(1) = objXmlMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
            ''''''''''''''''''''''''''''''''''
            '''STEP 5:Return Resultant XmlDoc To BackEnd/Ui
            ''''''''''''''''''''''''''''''''''
            Return strSuccess

        Catch
            Throw
        Finally
            'DesposeOfObjects() First remove all objects, then: the Garbage collector is alerted
            '''This is done to ensure that object variables do not stay in memory after the function has terminated	
            Ds = Nothing
            HeaderCol = Nothing
            objXmlMsg = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag in the header: M (create/modify
    ''' entry), N (new), G (draft), U (unauthorised record), H (history) and V (view). Index 0 of
    ''' the result is the status ("-1" success, "0" failure, or a code passed through from a called
    ''' component) and index 1 is the rebuilt screen XML carrying any messages. A tag matching none
    ''' of these reaches the end without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim ObjWELNONOClient As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objBLFC As New WELNONO.SAM.BL.BL_SAMSequenceCreator
        Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim strMnuId As String
        Dim strCtdBy As String
        Dim strCtdDt As String
        Dim UnActLst As String
        Dim DrNoteBook As String
        Dim StrFocus As String
        Dim Operation As String
        Dim UniqueId As String
        Dim ConStr As String
        Dim str_EWithUniqueId As String
        Dim StrOprTag, StrPKDraft As String
        Dim ReturnString(2) As String
        Try
            Dim Strsuccess(2) As String
            ' HeaderCol and Ds here are the class-level fields, while UniqueId, Operation, ConStr,
            ' ObjDB and the lower-case strMnuId/strCtdBy/strCtdDt locals shadow their fields, so
            ' the StrMnuId and StrCtdBy used below are these locals.
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ' HDU_PK_ID identifies the draft or unauthorised entry that the G and U branches
            ' fetch.
            StrPKDraft = Ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ConStr = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrOprTag = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' The connection key joins menu, user and evDateTime, e.g. "M01" & "U7" & "T1" gives
            ' "M01U7T1"; the same key must be passed to every data call and to the close in
            ' Finally so they share one connection.
            UniqueId = StrMnuId & StrCtdBy & StrOprTag
            Strlang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' Purpose is the key value that identifies the sequence record in every BL, DAL and
            ' unauthorised-table call below.
            UnActLst = Ds.Tables("SAM_tSeqInitial").Rows(0).Item("Purpose")
            'To Set Operation ID of the screen
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            objAuth.FuncInitComp()
            UnActLst = Ds.Tables("SAM_tSeqInitial").Rows(0).Item("Purpose")
            str_EWithUniqueId = StrMnuId & StrCtdBy & StrCtdDt & StrOprTag
            objBLFC.ScrXmlCaption = _ScrXmlCaption
            objBLFC.ScrXmlSchema = _ScrXmlSchema

            ' In create/modify entry the checks run in order: operation ID validity, then any
            ' pending unauthorised record, then whether one already exists, and only if none is
            ' pending is the record grid loaded.
            If Operation = "M" Then
                ''Operation="M" when user enter to create new record
                Strsuccess = objBLFC.FnChkOperationID(UniqueId, UnActLst, strerrmsg, Strlang)
                ' A "0" from the check means the operation ID is not usable; its message in index
                ' 1 becomes the error text shown on the returned screen.
                If Strsuccess(0) = "0" Then
                    strerrmsg = Strsuccess(1)
                    Strsuccess(0) = "0"
                    Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    ''Operation is Modify then Modify button is diabled (by checking UnAuth Table)
                    Strsuccess = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, UnActLst, StrBrId)
                    ' Status "6" from the unauthorised lookup adds message P010 and keeps "6" as
                    ' the returned status so the UI can tell this case apart.
                    If Strsuccess(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", ObjtDll.FNReadResource("P010", Strlang, "MSG"), "")
                        Strsuccess(1) = strerrmsg
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    ElseIf Strsuccess(0) <> "0" Then '' Check operation 
                        ''Checking the operation is already Created or not
                        ReturnString = ObjDal.FuncGetheadStatus(UniqueId, UnActLst)
                        If ReturnString(0) = "-1" Then
                            Dim objDSA As New DataSet
                            'String To Dataset
                            objDSA = ObjtDll.FnXMLToDS(ReturnString(1), "")
                            Call objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", objDSA.Tables(0).Rows(0).Item("SendToEdit"))
                            Call objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", objDSA.Tables(0).Rows(0).Item("LstModBy"))
                            Call objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", objDSA.Tables(0).Rows(0).Item("LstModDt"))
                            objDSA = Nothing
                        End If
                        ' The unauthorised payload is XML whose first table's first row holds the
                        ' saved screen XML in XmlStr, hence the second parse that replaces Ds with
                        ' the saved screen data.
                        Ds = ObjtDll.FnXMLToDS(Strsuccess(1), "")
                        Ds = ObjtDll.FnXMLToDS((Ds.Tables(0).Rows(0).Item("XmlStr")), "")
                        ObjWELNONOClient.FnReturnRecStatusEnt(UniqueId, Strlang, StrMnuId, UnActLst, HeaderCol, Operation, StrBrId, "N", "N")
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else ''''If nochecking then the screen enters into create mode & fetch the GRD for Menuid
                        ' No pending record: the record grid XML is placed in GRDItems_GrdXml of
                        ' the first TBLCONTROL row and success is forced regardless of FnSelect's
                        ' own status.
                        Strsuccess = ObjDal.FnSelect(UniqueId, UnActLst)
                        Ds.Tables("TBLCONTROL").Rows(0).Item("GRDItems_GrdXml") = Strsuccess(1)
                        Strsuccess(0) = "-1"
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If
                Return Strsuccess
            ElseIf Operation = "N" Then ''Used to Create New Entry
                ' The status from the existence check is swapped before returning: "-1" becomes
                ' "0" with index 1 used as the error text, and "0" becomes "-1". Any other status
                ' falls through to the end of the function.
                Strsuccess = objBLFC.FnChkOperationIDExixts(UniqueId, UnActLst, strerrmsg, Strlang)
                If Strsuccess(0) = "-1" Then
                    Strsuccess(0) = "0"
                    strerrmsg = Strsuccess(1)
                    Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return Strsuccess 'Operation ID doesn't Exists
                ElseIf Strsuccess(0) = "0" Then
                    Strsuccess(0) = "-1"
                    Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return Strsuccess 'Operation ID Exists
                End If
            ElseIf Operation = "G" Then '' Used for Draf Mode
                ' The draft is fetched by the HDU_PK_ID the UI sent and unwrapped from its XmlStr
                ' column the same way as unauthorised data.
                Strsuccess = objDrft.FnGetDraft(UniqueId, StrPKDraft)
                Ds = ObjtDll.FnXMLToDS(Strsuccess(1), "")
                Ds = ObjtDll.FnXMLToDS((Ds.Tables(0).Rows(0).Item("XmlStr")), "")
                ' The draft key is written back because the unwrapped XML replaces Ds; FnSetToDB
                ' later reads HDU_PK_ID from this table to delete (GC) or replace (GF) the same
                ' draft.
                Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = StrPKDraft
                Strsuccess(0) = "-1"
                Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Return Strsuccess
            ElseIf Operation = "U" Then '' Set Unauth =U user want to view Unauth Record details
                ' The unauthorised record is loaded by HDU_PK_ID, and the status from FnGETUnAuth
                ' is returned unchanged in index 0.
                Strsuccess = objAuth.FnGETUnAuth(UniqueId, StrPKDraft)
                Ds = ObjtDll.FnXMLToDS(Strsuccess(1), "")
                Ds = ObjtDll.FnXMLToDS((Ds.Tables(0).Rows(0).Item("XmlStr")), "")
                ObjWELNONOClient.FnReturnRecStatusEnt(UniqueId, Strlang, StrMnuId, UnActLst, HeaderCol, Operation, StrBrId, "N", "N")
                Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Return Strsuccess
            ElseIf Operation = "H" Then '' Set History = "H"
                Dim dsGRD As New DataSet
                Dim strGRD(2) As String
                ' History mode: the grid is filled only when FnSelect_H succeeds, yet the response
                ' is rebuilt after the record-status call and returned as "-1" in either case.
                strGRD = ObjDal.FnSelect_H(UniqueId, UnActLst)
                If strGRD(0) = "-1" Then
                    Ds.Tables("TBLCONTROL").Rows(0).Item("GRDItems_GrdXml") = strGRD(1)
                    Strsuccess(0) = "-1"
                    Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                End If
                ObjWELNONOClient.FnReturnRecStatusEnt(UniqueId, Strlang, StrMnuId, UnActLst, HeaderCol, Operation, StrBrId, "N", "N")
                Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Strsuccess(0) = "-1"
                Return Strsuccess
            ElseIf Operation = "V" Then ''Used to Modify View Entry
                ' ''''Modified To Check Operation ID Exists Or Not
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                Strsuccess = objBLFC.FnChkOperationID(UniqueId, UnActLst, strerrmsg, Strlang)
                If Strsuccess(0) = "0" Then
                    strerrmsg = Strsuccess(1)
                    Strsuccess(0) = "0"
                    Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    Strsuccess = ObjDal.FnViewSelect(UniqueId, UnActLst, strerrmsg, Strlang)
                    ' On success the grid XML goes into GRDItems_GrdXml; otherwise FnViewSelect's
                    ' index 1 is shown as the error text with status "0".
                    If Strsuccess(0) = "-1" Then
                        Ds.Tables("TBLCONTROL").Rows(0).Item("GRDItems_GrdXml") = Strsuccess(1)
                        Strsuccess(0) = "-1"
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        Strsuccess(0) = "0"
                        strerrmsg = Strsuccess(1)
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If
                Return Strsuccess
                ' '''''''''''''''''''''''''''''
            End If
        Catch
            Throw
        Finally
            'DesposeOfObjects() First remove all objects, then: the Garbage collector is alerted
            '''This is done to ensure that object variables do not stay in memory after the function has terminated	
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen inside one read-committed transaction keyed by UniqueId. Unlike the fetch
    ''' methods it fills the class-level fields (Detailds, HeaderCol, UniqueId, StrMnuId, StrScrId,
    ''' Operation, strPKID and the rest) that FnInsert, FnUpdate, FnDraftConfirm, FnInsertDraft,
    ''' FnReject and FnApprove read, so those helpers need this method to run first. Helpers signal
    ''' failure through ErrorFlag, which decides commit or rollback.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Dim str_EWithUniqueId As String
        Dim objDAL As New WELNONO.SAM.BL.BL_SAMSequenceCreator
        Try
            ' Reset per call because the field survives between calls on the same instance; a
            ' leftover 1 would roll back an otherwise good save.
            ErrorFlag = 0
            XMLString = strXml
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Detailds, strerrmsg, _ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")

            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            str_EWithUniqueId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            Strlang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            Dim UnActLst As String = Detailds.Tables(0).Rows(0).Item("Purpose")
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' This key uses the screen ID, not the menu ID used by the fetch, delete and UI-event
            ' methods, e.g. "S05" & "U7" & "T1" gives "S05U7T1"; every helper uses this same field
            ' so all writes join this transaction.
            UniqueId = StrScrId & StrCtdBy & str_EWithUniqueId
            ConStr = objBbkConfig.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            Dim ListOfValues As Collection
            ReturnString(0) = "-1"
            objDAL.ScrXmlCaption = _ScrXmlCaption
            objDAL.ScrXmlSchema = _ScrXmlSchema
            ' NC saves a new record and requires a non-empty Purpose; an empty value returns
            ' status "0" with message V013 before anything is written.
            If Operation = "NC" Then
                If UnActLst = "" Then
                    ReturnString(0) = "0"
                    ReturnString(1) = objXMLMsg.FuncAppendMessage(strerrmsg, "V013", "VALIDATION", objXMLMsg.FnGetMsg("V013", Strlang, "Purpose", "", ""), "")
                Else
                    ReturnString(0) = "-1"
                End If
                If ReturnString(0) = "0" Then
                    strerrmsg = ReturnString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                    ' This early return skips both commit and rollback, leaving only the
                    ' connection close in Finally.
                    Return ReturnString
                End If
                FnInsert(strXml)
                If ErrorFlag = 0 Then
                    ReturnString(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", Strlang, "MSG"), "")
                Else
                    ReturnString(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", Strlang, "MSG"), "")
                End If
            ElseIf Operation = "MC" Then

                ' MC updates an existing record only after the operation ID check passes; a "0"
                ' result returns its message without writing.
                ReturnString = objDAL.FnChkOperationID(UniqueId, UnActLst, strerrmsg, Strlang)
                If ReturnString(0) = "0" Then
                    ReturnString(0) = "0"
                    strerrmsg = ReturnString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                    Return ReturnString
                ElseIf ReturnString(0) = "-1" Then
                    If ReturnString(0) = "0" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString 'Operation ID doesn't Exists

                    End If
                    FnUpdate()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", ObjtDll.FNReadResource("P001", Strlang, "MSG"), "")
                    ReturnString(0) = "-1"
                End If
            ElseIf Operation = "GC" Then
                ' GC inserts the record and deletes its draft, so both are committed or rolled
                ' back together according to ErrorFlag.
                FnDraftConfirm(strXml)
                If ErrorFlag = 0 Then
                    ReturnString(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", Strlang, "MSG"), "")
                Else
                    ReturnString(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", Strlang, "MSG"), "")
                End If
            ElseIf Operation = "NF" Then
                ' NF and GF both replace the stored draft, since FnUpdateDraft simply calls
                ' FnInsertDraft.
                FnInsertDraft()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", Strlang, "MSG"), "")
            ElseIf Operation = "GF" Then
                FnUpdateDraft()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", Strlang, "MSG"), "")
            ElseIf Operation = "R" Then
                ' FnReject and FnApprove append their own messages to strerrmsg, so no message is
                ' added here.
                FnReject()
            ElseIf Operation = "A" Then
                FnApprove()
            End If
            ' Whatever the operation, a non-zero ErrorFlag rolls back every write made under
            ' UniqueId and forces status "0".
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
                ReturnString(0) = "0"
            End If
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
            Return ReturnString
        Catch ex As Exception
            ' Any exception from the helpers undoes the whole transaction before being rethrown.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record in one transaction, in a fixed order: first the pending unauthorised
    ''' entries for the Purpose key, then the record itself through the DAL. The commit happens only
    ''' when both steps return "-1"; any other result rolls back and returns status "0" or the DAL's
    ''' status with message E001.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim ObjWELNONOClient As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim dsData As New DataSet
        Dim HeaderCol() As Collection
        Dim StrMnuId As String
        Dim StrCtdBy As String
        Dim StrCtdDt As String
        Dim StrBrId As String
        Dim Operation As String
        Dim UnActLst As String
        Dim UniqueId As String
        Dim ConStr As String
        Dim StrApprovedStatus As String
        Dim EnteredOn As String
        Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Try
            Dim StrSuccess(2) As String
            ' Parses into the class-level Ds, while the local HeaderCol shadows the field.
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ConStr = objBbkConfig.GetCnStr
            strMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            strCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            strCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            strBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            EnteredOn = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            UniqueId = strMnuId & strCtdBy & EnteredOn
            Strlang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' Purpose from the first table is the key for both the unauthorised cleanup and the
            ' record delete.
            UnActLst = Ds.Tables(0).Rows(0).Item("Purpose")
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ObjDal.ScrXmlSchema = ScrXmlSchema
            StrSuccess = objAuth.FnDelUnAuthRecs(UniqueId, StrMnuId, UnActLst, strBrId)
            If StrSuccess(0) = "-1" Then
                StrSuccess = ObjDal.FnDelete(UniqueId, UnActLst)
                If StrSuccess(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", ObjtDll.FNReadResource("P002", Strlang, "MSG"), "")
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", Strlang, "MSG"), "")
                End If
                StrSuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
            Else
                ' When the unauthorised cleanup fails its own message in index 1 becomes the error
                ' text and the record delete is not attempted.
                StrSuccess(0) = "0"
                strerrmsg = StrSuccess(1)
                StrSuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
            End If
            If StrSuccess(0) = "-1" Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If
            Return StrSuccess
        Catch ex As Exception
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

    ''' <summary>
    ''' Handles UI control events. The only case acted on is TextChanged on TXTGLHeadId, which looks
    ''' up the GL head and fills HeadName and CyId in the first FRW_tBRuleLnk row. Every other
    ''' control/event pair returns the request XML unchanged with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strxml As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As String) As Object
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim ObjWELNONOClient As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objBlCTSM_Add As New WELNONO.SAM.BL.BL_A_CTransferMapping_Add
        Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim StrGLHeadId As String
        Dim StrMnuId As String
        Dim StrCtdBy As String
        Dim StrCtdDt As String
        Dim UnActLst As String
        Dim Operation As String
        Dim EnteredOn As String
        Dim Unique_Id As String
        Dim ConStr As String
        Dim ds1 As New DataSet
        Dim Strsuccess() As String
        Try
            ReDim Strsuccess(2)
            objXMLMsg.FuncGetXMLString(strxml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ConStr = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            EnteredOn = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Unique_Id = StrMnuId & StrCtdBy & EnteredOn
            strlang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' Read before the connection opens, so FRW_tBRuleLnk must be present with a row for
            ' every event, not just the handled one.
            StrGLHeadId = Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("GLHeadId")
            ''''''''''Connection is established''''''''''
            ObjDB.FuncCreateConnection(Unique_Id, ConStr)

            ''''''''''''''''''''''''''
            ObjDal.ScrXmlCaption = ScrXmlCaption
            ObjDal.ScrXmlSchema = ScrXmlSchema

            ''Used to get headname
            If ctrlname = "TXTGLHeadId" And Eventname = "TextChanged" Then
                Strsuccess = ObjDal.FnGetHeadDetails(Unique_Id, StrGLHeadId, strerrmsg, strlang)
                'String To Dataset
                If Strsuccess(0) = "-1" Then
                    ' The lookup result is XML whose first table's first row supplies HeadName and
                    ' CyId.
                    ds1 = ObjtDll.FnXMLToDS(Strsuccess(1), "")
                    Ds.Tables("FRW_tBRuleLnk").Rows(0)("HeadName") = ds1.Tables(0).Rows(0).Item("HeadName")
                    Ds.Tables("FRW_tBRuleLnk").Rows(0)("CyId") = ds1.Tables(0).Rows(0).Item("CyId")
                    Strsuccess(0) = "-1"
                    Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    ' An empty head ID counts as a cleared field: the screen returns with success
                    ' and no lookup error.
                    If Len(StrGLHeadId) = 0 Then
                        Strsuccess(0) = "-1"
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        ' A non-empty ID that the lookup cannot resolve blanks both dependent
                        ' fields and returns the lookup's message with status "0".
                        Ds.Tables("FRW_tBRuleLnk").Rows(0)("HeadName") = ""
                        Ds.Tables("FRW_tBRuleLnk").Rows(0)("CyId") = ""
                        Strsuccess(0) = "0"
                        strerrmsg = Strsuccess(1)
                        Strsuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If

                ''''''''''''''''''''''''''''''''
            Else
                Strsuccess(0) = "-1"
                Strsuccess(1) = strxml
            End If
            Return Strsuccess

        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(Unique_Id)
        End Try

    End Function

    ''' <summary>
    ''' Writes a new record and, when the menu needs approval, a matching unauthorised entry. It
    ''' relies on UniqueId and Detailds set by FnSetToDB and reports failure only by setting
    ''' ErrorFlag to 1; the record written is serialised from Detailds, not from strXml.
    ''' </summary>
    Public Function FnInsert(ByVal strXml As String) As String

        Dim UnActLst As String
        Dim StrSuccess(3) As String
        Dim Ds As DataSet
        Dim strXmlDoc As String
        Dim StrIsHistory As String
        Dim strFieldsname, UnActValues, EnteredOn, Operation As String
        Dim StrApprovedStatus(1) As String
        Dim success1(2) As String
        Try

            Dim strXmlIns As String
            Dim StrSuccessMsg As String
            strFieldsname = "Purpose"
            ReDim StrSuccess(3)
            ' Reparsing strXml refreshes HeaderCol and the user, branch and screen fields from the
            ' same request; the local Ds receives the dataset instead of Detailds.
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")

            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")

            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            EnteredOn = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            strXmlDoc = Detailds.GetXml
            strXmlDoc = ObjtDll.FnDSToXML(Detailds)
            UnActValues = Detailds.Tables(0).Rows(0).Item(strFieldsname)
            ' FnChkApprv decides the branch: "0" means no approval is needed and the history flag
            ' is asked of FnIsHistory; any other value stores the record with history "N" and
            ' queues it for authorisation.
            StrApprovedStatus = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If StrApprovedStatus(0) = "0" Then
                StrIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                StrIsHistory = "N"
            End If
            ' A "0" from the insert marks the save failed, and no unauthorised entry is written.
            StrSuccess = ObjDal.FnInsert(UniqueId, strXmlDoc, StrScrId, StrIsHistory, StrCtdBy, StrCtdDt)
            If StrSuccess(0) = "0" Then
                ErrorFlag = 1
            Else
                If StrApprovedStatus(0) <> "0" Then
                    ' Each of these branches makes the same FnInsertUnAuth call with the same
                    ' arguments, so neither the parent menu nor the earlier lookup changes what is
                    ' written.
                    If _ParentMnuId <> "" Then
                        success1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId)
                        If success1(0) = "0" Then
                            success1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId, "", StrCtdBy, StrCtdDt, strXmlDoc)
                            If success1(0) <> "-1" Then
                                StrSuccessMsg = "0"
                            End If
                        Else
                            success1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId, "", StrCtdBy, StrCtdDt, strXmlDoc)
                            If success1(0) <> "-1" Then
                                StrSuccessMsg = "0"
                            End If
                        End If
                    Else
                        success1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId, "", StrCtdBy, StrCtdDt, strXmlDoc)
                        If success1(0) <> "-1" Then
                            StrSuccessMsg = "0"
                        End If
                    End If
                End If
            End If
            ' A failed unauthorised insert also fails the whole save, so FnSetToDB rolls back the
            ' record insert as well.
            If StrSuccessMsg = "0" Then ErrorFlag = 1
            StrSuccess(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing record from the class-level Detailds and the context set by FnSetToDB.
    ''' When approval is required, the pending unauthorised entry is inserted or refreshed and the
    ''' record is updated with history "N" and final flag "Y". Otherwise the record is updated with
    ''' the FnIsHistory flag and "N". The results of these calls are not checked, so ErrorFlag is
    ''' not changed here.
    ''' </summary>
    Public Function FnUpdate() As String

        Dim UnActLst As String
        Dim strXmlDoc As String
        Dim StrIsHistory As String
        Dim StrSuccess(3) As String
        Dim UnActValues As String
        Dim strFieldsname As String
        Dim success As String
        Dim success1(2) As String
        Try
            strFieldsname = "Purpose"
            ReDim StrSuccess(3)
            StrIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            strXmlDoc = ObjtDll.FnDSToXML(Detailds)
            UnActValues = Detailds.Tables(0).Rows(0).Item(strFieldsname)
            StrSuccess = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If StrSuccess(0) <> "0" Then
                success1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId)
                ' A "0" from the lookup is treated as no pending entry yet, so one is inserted;
                ' otherwise the existing one is updated.
                If success1(0) = "0" Then
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId, "", StrCtdBy, StrCtdDt, strXmlDoc)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId, "", strXmlDoc, StrCtdBy, StrCtdDt)
                End If
                StrIsHistory = "N"
                ObjDal.FnUpdate(UniqueId, strXmlDoc, StrScrId, StrIsHistory, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                ObjDal.FnUpdate(UniqueId, strXmlDoc, StrScrId, StrIsHistory, StrCtdBy, StrCtdDt, Operation, "N")
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Inserts the record, then deletes the draft keyed by strPKID (HDU_PK_ID from the request)
    ''' under the same UniqueId, so the draft removal is part of FnSetToDB's transaction.
    ''' </summary>
    Public Function FnDraftConfirm(ByVal strXml As String) As String
        FnInsert(strXml)
        objDrft.FnDeleteDraft(UniqueId, strPKID)
    End Function

    ''' <summary>
    ''' Stores the current Detailds as the draft for HDU_PK_ID by deleting any draft with that key
    ''' and inserting a fresh one, so calling it again for the same key leaves one draft.
    ''' </summary>
    Public Function FnInsertDraft() As String

        Dim StrDrfId As String
        Dim UnActLst As String
        Dim StrSuccess(3) As String
        Dim strFieldsname As String
        Dim PKDatas As String
        Dim DrftStringXml As String
        Dim Success1(2) As String
        strFieldsname = "Purpose"
        StrDrfId = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        UnActLst = Detailds.Tables(0).Rows(0).Item(strFieldsname)
        objDrft.FnDeleteDraft(UniqueId, StrDrfId)
        StrSuccess = objDrft.FnInsertDraft(UniqueId, StrMnuId, UnActLst, StrBrId, "", ObjtDll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function

    Public Function FnUpdateDraft() As String
        FnInsertDraft()
    End Function

    Public Function FnDraftUpdate() As String
        FnInsertDraft()
    End Function

    ''' <summary>
    ''' Rejects the pending entry and then updates the record with the current screen data. If the
    ''' authorisation reject fails, its status replaces the update status, and the unauthorised
    ''' entry is deleted in either case. A failure sets ErrorFlag and message E001 so FnSetToDB
    ''' rolls back all of it; success adds P004. The message text is read for "en-US" whatever the
    ''' user's language.
    ''' </summary>
    Public Function FnReject() As String

        Dim UnActLst As String
        Dim StrSuccess(3) As String
        Dim StrIsHistory As String
        Dim success1(2) As String
        Dim StrFocus As String

        UnActLst = Detailds.Tables(0).Rows(0).Item("Purpose")
        StrIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        ' Both Purpose and the class fields set by FnSetToDB identify which pending entry is
        ' rejected.
        success1 = objAuth.FnReject(UniqueId, StrMnuId, UnActLst, StrBrId)
        StrSuccess = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Detailds), StrScrId, StrIsHistory, StrCtdBy, StrCtdDt, Operation, "N")
        If success1(0) <> "-1" Then
            StrSuccess(0) = success1(0)
        End If
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, UnActLst, StrBrId)
        If StrSuccess(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
            ErrorFlag = 1
        End If
        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
    End Function

    ''' <summary>
    ''' Approves the pending entry and maps the approval status to a message. Only "1" writes data:
    ''' the approved payload is unwrapped, stored as the record and the pending entry deleted, with
    ''' P003 on success or E014 on failure. "2" is reported as success with P003, "3" and "5" give
    ''' P007 and "4" gives P008. Messages are read for "en-US".
    ''' </summary>
    Public Function FnApprove() As String

        Dim UnActLst As String
        Dim StrIsHistory As String
        Dim StrSuccess(3) As String
        Dim strFieldsname As String
        Dim UnActValues As String
        Dim ReadXML As String
        strFieldsname = "Purpose"
        Try
            UnActValues = Detailds.Tables(0).Rows(0).Item(strFieldsname)
            StrIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrSuccess = objAuth.FnApprove(UniqueId, StrMnuId, UnActValues, StrBrId, StrCtdBy, StrCtdDt)
            If StrSuccess(0) = "1" Then
                ' The approval payload is XML whose first table's first cell holds the record XML,
                ' so it is parsed twice and the class-level Ds is overwritten with the approved
                ' data.
                Ds = ObjtDll.FnXMLToDS(StrSuccess(1), "")
                Ds = ObjtDll.FnXMLToDS((Ds.Tables(0).Rows(0).Item(0)), "")
                StrSuccess = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Ds), StrScrId, StrIsHistory, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, UnActValues, StrBrId)
                If StrSuccess(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            ElseIf StrSuccess(0) = "2" Then
                StrMsgId = "P003"
                ' Only this non-"1" code is turned into "-1"; the other codes keep their own value
                ' in StrSuccess(0).
                StrSuccess(0) = "-1"
            ElseIf StrSuccess(0) = "3" Then
                StrMsgId = "P007"
            ElseIf StrSuccess(0) = "4" Then
                StrMsgId = "P008"
            ElseIf StrSuccess(0) = "5" Then
                StrMsgId = "P007"
            End If
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table of Ds and sets it to ItmVal in each
    ''' row. An empty ItmVal leaves the new column DBNull, zero rows leave only the column added,
    ''' and a name already present makes Columns.Add throw, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef Ds As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            Ds.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To Ds.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    Ds.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function
End Class
End Namespace
