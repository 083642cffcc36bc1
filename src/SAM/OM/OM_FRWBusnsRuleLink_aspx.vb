Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.WELNONOGEN
Imports WELNONO.SAM.DAL
Imports WELNONO.DAL_WELNONO.clsWELNONO

Namespace SAM.OM
Partial Public Class OM_FRWBusnsRuleLink_aspx

    'OM CLASS will Manipulate the Data

    'Variable Declaration
    Dim ObjPageBL As New BL.BL_FRWBusnsRuleLink_aspx
    ''' <summary>
    ''' These fields carry per-request state from FnSetToDB into the helpers it calls: FnInsert,
    ''' FnUpdate, FnDraftConfirm, FnInsertDraft, FnReject and FnApprove. Those helpers take no
    ''' header arguments and read UniqueId, StrMnuId, StrScrId, StrBrId, StrCtdBy, StrCtdDt,
    ''' Operation and strPKID from here, so FnSetToDB must fill them first. FnSetToDB resets
    ''' ErrorFlag to 0, and a helper sets it to 1 on failure, which turns the final commit into a
    ''' rollback.
    ''' </summary>
    Dim StrMsgId, strPKID, StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId, Operation, UniqueId, ConStr, StrLang, XMLString, strerrmsg, ErrorFlag As String
    ''' <summary>
    ''' Reply pair used by every public function. Index 0 holds the status, where "-1" means success
    ''' and "0" means failure throughout this class, and index 1 holds the reply XML. New String(2)
    ''' gives indices 0 to 2.
    ''' </summary>
    Dim ReturnString() As String = New String(2) {}
    ''' <summary>
    ''' KeyField1 and KeyField2 name the columns that FnSetToDB reads from the first row of the
    ''' first detail table to identify the record. FnSetToDB, FnInsert, FnUpdate, FnReject and
    ''' FnApprove join the two values as CallerType|CallerTypeId, so X and 12 give X|12, and that
    ''' string keys the unauthorized records.
    ''' </summary>
    Private ReadOnly KeyField1 As String = "CallerTypeId"
    Private ReadOnly KeyField2 As String = "CallerType"
    Private _ScrXmlCaption, _ScrXmlSchema, _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' Header entries parsed from the request XML. FnRtnEntColValue reads an entry by name, such as
    ''' evMnuId or evUsrId, and FuncSetXMLString writes the collection back into the reply. Any
    ''' change made to HeaderCol, such as the modified-status entries set in FnFetchFrmDB, therefore
    ''' reaches the page.
    ''' </summary>
    Dim HeaderCol() As Collection
    ''' <summary>
    ''' Detail tables parsed by FnSetToDB. The insert, update, draft, reject and approve helpers
    ''' serialize this dataset with FnDSToXML as the record body, so it must hold the current
    ''' request's data when they run. FnRtnListItem replaces it with a new dataset.
    ''' </summary>
    Dim Detailds As New DataSet

    Public Property ParentScrId As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Read by FnInsert on the approval path. When this value is non-empty, FnInsert looks up an
    ''' existing unauthorized record before it inserts a new one.
    ''' </summary>
    Public Property ParentMnuId As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property

    Public Property ScrXmlCaption As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every FuncGetXMLString call in this class and assigned to the BL and DAL objects
    ''' before they are used, so it should be set before any public function runs.
    ''' </summary>
    Public Property ScrXmlSchema As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    'Objects Initialization
    Dim objXMLMsg As New clsXMLMessage
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objBbkConfig As New CBS_Config
    Dim ObjConDB As New DAComCon
    Dim ObjtDll As New StrManip
    Dim objDrft As New DAL_Draft
    Dim objAuth As New TTUnAuthorized
    Dim ObjDal As New DAL.clsDAL_FRWBusnsRuleLink_aspx
    ''' <summary>
    ''' Shared by FnFetchFrmDB, FnDeleteFrmDB, FnCallFrmUIEvent and FnApprove. Each of them either
    ''' passes it to FuncGetXMLString or replaces it with a parsed dataset before reading it.
    ''' </summary>
    Dim Ds As New DataSet

    'Functions
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim objClsXml As New clsXMLMessage
        Dim HeaderCol() As Collection
        Dim Ds As New DataSet
        Dim StrPageErrMsg As String
        Try
            Dim Result(2) As String

            Ds.DataSetName = "DETAIL"

            ' Parses the request into the local HeaderCol and Ds, which shadow the class fields.
            ' The dataset is named DETAIL. Apart from StrBrId, this method leaves the shared state
            ' untouched.
            objClsXml.FuncGetXMLString(strXml, HeaderCol, Ds, StrPageErrMsg, ScrXmlSchema)

            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            ' Stamps the caller's branch from evBrId into the first TBLCONTROL row so the page
            ' shows it. The parsed XML must contain TBLCONTROL with at least one row, or this line
            ' throws.
            Ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrBrId
            ' Always reports success. Problems from parsing travel only in StrPageErrMsg, which
            ' FuncSetXMLString writes into the reply XML.
            Result(0) = "-1"
            Result(1) = objClsXml.FuncSetXMLString(HeaderCol, Ds, StrPageErrMsg)
            Return Result

        Catch
            Throw
        Finally
            Ds = Nothing
            HeaderCol = Nothing
            objClsXml = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves the record for the tag in evOprtnTag inside one read-committed transaction keyed by
    ''' UniqueId. The request is parsed into the shared HeaderCol and Detailds fields, and the
    ''' header values are copied into fields. The case chosen by the tag then runs checks and calls
    ''' a helper. The transaction commits while ErrorFlag is still 0 and rolls back when it is not
    ''' or when an exception occurs, and the connection is closed in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        'Variable Declaration
        Dim StrCallerType, StrCallerTypeId, ActDate As String
        Dim ObjBL As WELNONO.SAM.BL.BL_FRWBusnsRuleLink_aspx
        Dim CalTypeId As String

        Try
            ObjBL = New WELNONO.SAM.BL.BL_FRWBusnsRuleLink_aspx
            ErrorFlag = 0

            'Get the Values From XML
            'FuncGetXMLString works opposite to FuncSetXMLString
            XMLString = strXml
            ' Parses into the shared fields rather than locals so that FnInsert, FnUpdate and the
            ' draft, reject and approve helpers work on the same data.
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Detailds, strerrmsg, ScrXmlSchema)

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            ActDate = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            'Get various elements from xml using keyfield 
            StrCallerType = Detailds.Tables(0).Rows(0)(KeyField2)
            StrCallerTypeId = Detailds.Tables(0).Rows(0)(KeyField1)
            ' strPKID identifies the draft row that FnDraftConfirm deletes after a confirmed save.
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            CalTypeId = StrCallerType + "|" + StrCallerTypeId
            'Set Unique Id For Multiuser Authentication 
            UniqueId = StrScrId + StrCtdBy + ActDate

            'Get Connection String From Config file
            ConStr = objBbkConfig.GetCnStr

            ' UniqueId joins screen id, user id and evDateTime with no separator, so S10, U5 and
            ' 0930 give S10U50930. That same string keys the connection and transaction opened
            ' here and is passed to every BL, DAL and authorization call below.
            ObjConDB.FuncCreateConnection(UniqueId, ConStr)
            ObjConDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.TTReadCommitted)
            ' Defaults the status to success. Cases that never set it, such as NF, GF, R, A and
            ' any tag not listed, return "-1" with whatever message has accumulated.
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema

            Select Case Operation

                ' New-record save. FnChkCallerType must return "0" to continue. A "-1" is turned
                ' into a failure reply that carries its message, and grid validation must then
                ' return something other than "0" before FnInsert runs. The early Returns leave
                ' before the commit or rollback step below, so only the Finally block runs.
                Case "NC"
                    'Check for Valid Operation
                    ReturnString = ObjBL.FnChkCallerType(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)
                    If ReturnString(0) = "-1" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "0" Then

                        ' The detail dataset is handed to grid validation as XML text produced by
                        ' FnDSToXML.
                        ReturnString = ObjBL.FnGridValidation(UniqueId, StrCallerType, StrCallerTypeId, ObjtDll.FnDSToXML(Detailds), strerrmsg, StrLang)
                        If ReturnString(0) = "0" Then
                            strerrmsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                            Return ReturnString
                        Else
                            ' FnInsert re-parses strXml for its header values, but the record body
                            ' it stores comes from Detailds. Its only failure signal is ErrorFlag.
                            FnInsert(strXml)
                            ReturnString(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")
                        End If

                    End If
                ' Modify save, with the first check reversed. Here FnChkCallerType must return
                ' "-1" to continue, and a "0" returns its message as a failure.
                Case "MC"
                    'Check for valid operation.Qry Case
                    ReturnString = ObjBL.FnChkCallerType(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "-1" Then
                        ReturnString = ObjBL.FnGridValidation(UniqueId, StrCallerType, StrCallerTypeId, ObjtDll.FnDSToXML(Detailds), strerrmsg, StrLang)
                        If ReturnString(0) = "0" Then
                            strerrmsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                            Return ReturnString
                        Else
                            'Modify
                            FnUpdate()
                            ' ErrorFlag was set by FnUpdate when the DAL update, or a new
                            ' unauthorized insert, did not return "-1".
                            If ErrorFlag = 0 Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", ObjtDll.FNReadResource("P001", StrLang, "MSG"), "")
                                ReturnString(0) = "-1"
                            Else
                                ReturnString(0) = "0"
                            End If
                        End If
                    End If

                ' FnDraftConfirm inserts through FnInsert and then deletes the draft keyed by
                ' strPKID. This case runs neither the caller-type check nor grid validation first.
                Case "GC"
                    'Draft (Confirmed)
                    FnDraftConfirm(strXml)
                    ReturnString(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")

                ' NF and GF both end in FnInsertDraft, which deletes any draft with the same
                ' HDU_PK_ID and inserts the current data. Both report message P005.
                Case "NF"
                    'UnConfirmed Save As Draft
                    FnInsertDraft()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")
                Case "GF"
                    'Update Draft
                    FnUpdateDraft()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")
                ' Reject and Approve append their own messages and never set ErrorFlag, so the
                ' step below commits after them.
                Case "R"
                    'Reject
                    FnReject()
                Case "A"
                    'Approve
                    FnApprove()
            End Select
            ' Only ErrorFlag decides between commit and rollback. A "0" left in ReturnString(0)
            ' does not by itself cause a rollback.
            If ErrorFlag = 0 Then
                ObjConDB.FuncCommitTransaction(UniqueId)
            Else
                ObjConDB.FuncRollbackTransaction(UniqueId)
            End If
            ' Builds the reply from the shared HeaderCol, Detailds and the message text gathered
            ' along the way.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
            Return ReturnString
        Catch ex As Exception
            ' Rolls back the transaction for this UniqueId and then rethrows, so the caller sees
            ' the original exception.
            ObjConDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjConDB.FuncCloseConnection(UniqueId)
        End Try


    End Function

    ''' <summary>
    ''' Loads a record for the page, choosing its source by evOprtnTag. M and V read the main table,
    ''' M reads the unauthorized store instead when a pending record exists, U reads the
    ''' unauthorized store, G reads the draft store and H reads history; N only validates. Reads use
    ''' a local connection keyed by UniqueId with no transaction, closed in Finally. A tag outside
    ''' this set, or a status under N other than "-1" or "0", leaves the If chain without a Return,
    ''' so the function returns Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()

        'Variable Declaration
        Dim UniqueId As String
        Dim OperatorId, ScrId, UniqueString, CalTypId, StrRecPKId, StrCallerType, StrCallerTypeId, ActDt, DtTime, Operation As String
        Dim ObjBL As WELNONO.SAM.BL.BL_FRWBusnsRuleLink_aspx
        Dim objDB As New DAComCon
        Dim ObjRecStatusXml As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objDrft As DAL_Draft
        Dim StrMnuId, ConStr, StrCtdBy, StrCtdDt As String
        Dim IsApprovalExec As String
        ObjBL = New WELNONO.SAM.BL.BL_FRWBusnsRuleLink_aspx
        objDrft = New DAL_Draft
        Dim Strxml1 As String
        Dim StrStatus() As String = New String(2) {}

        Try

            Dim strresult(2) As String
            'Get Values Passed In XML
            'FuncGetXMLString works opposite to FuncSetXMLString
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ' HDU_PK_ID is the key that the G, U and H branches use to find the draft,
            ' unauthorized or history rows.
            StrRecPKId = Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ConStr = objBbkConfig.GetCnStr()

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")

            DtTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            'Set Unique Id For Multiuser Authentication
            UniqueId = StrMnuId + StrCtdBy + DtTime
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' UniqueId here starts with evMnuId, while FnSetToDB starts it with evScrId.
            objDB.FuncCreateConnection(UniqueId, ConStr)

            objAuth.FuncInitComp()
            StrCallerType = Ds.Tables("FRW_tBRuleLnk").Rows(0)("CallerType")
            StrCallerTypeId = Ds.Tables("FRW_tBRuleLnk").Rows(0)("CallerTypeId")
            ' For example, CallerType X and CallerTypeId 12 give X|12, the key under which
            ' unauthorized records are filed.
            CalTypId = StrCallerType + "|" + StrCallerTypeId
            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema
            If Operation = "M" Then
                'For Modify
                strresult = ObjBL.FnChkCallerType(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)
                ' A "0" from the caller-type check stops the modify fetch and returns the check's
                ' message with status "0".
                If strresult(0) = "0" Then
                    strerrmsg = strresult(1)
                    strresult(0) = "0"
                    strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return strresult
                Else
                    'Check Authorization
                    Dim ApStatus As String
                    ' The authorization store decides where the data comes from. A "6" returns
                    ' message P010 with status "6" left unchanged. Any other non-"0" status means
                    ' a pending unauthorized record is shown. A "0" means the main table is read.
                    strresult = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, CalTypId, StrBrId)
                    If strresult(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", ObjtDll.FNReadResource("P010", StrLang, "MSG"), "")
                        strresult(1) = strerrmsg
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    ElseIf strresult(0) <> "0" Then
                        'For Authorized And Unautorized Records
                        StrStatus = ObjDal.FuncGetheadStatus(UniqueId, StrCallerType, StrCallerTypeId)
                        ' When the head status lookup succeeds, SendToEdit, LstModBy and LstModDt
                        ' from its first row are written into the header entries
                        ' evRecModifiedStatus, evModifiedBy and evModifiedDate, which travel back
                        ' in the reply.
                        If StrStatus(0) = "-1" Then
                            Dim DsOpStatus As New DataSet
                            DsOpStatus = ObjtDll.FnXMLToDS(StrStatus(1), "")
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsOpStatus.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsOpStatus.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsOpStatus.Tables(0).Rows(0).Item("LstModDt"))
                            DsOpStatus = Nothing
                        End If
                        ' Decoding takes two steps. The authorization result is XML whose first
                        ' row has an XmlStr column, and that column holds the stored record's XML,
                        ' which then replaces Ds. The G and U branches use the same pattern.
                        Ds = ObjtDll.FnXMLToDS(strresult(1), "")
                        Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0).Item("XmlStr"), "")

                        'Update Rec Status
                        ObjRecStatusXml.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, CalTypId, HeaderCol, Operation, StrBrId, "N", "N")
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        'Get Data From Child Table
                        strresult = ObjDal.FnSelect(UniqueId, StrCallerType, StrCallerTypeId)
                        ' The main-table rows come back as XML text and are placed in the
                        ' GRDBRDetails_GrdXml column of TBLCONTROL for the page grid. The status
                        ' is then forced to "-1" regardless of what FnSelect returned.
                        Ds.Tables("TBLCONTROL").Rows(0)("GRDBRDetails_GrdXml") = strresult(1)
                        strresult(0) = "-1"
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If
                Return strresult
            ElseIf Operation = "N" Then
                ' New-record check, with the sense reversed from M. A "-1" from FnChkCallerType is
                ' returned as a failure, and a "0" continues to FnChkValidCallerTypeID.
                strresult = ObjBL.FnChkCallerType(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)


                If strresult(0) = "-1" Then
                    strresult(0) = "0"
                    strerrmsg = strresult(1)
                    strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return strresult
                ElseIf strresult(0) = "0" Then


                    strresult = ObjBL.FnChkValidCallerTypeID(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)
                    ' When the second check returns "0", its message is returned. Otherwise its
                    ' status is passed back as the check returned it.
                    If strresult(0) = "0" Then
                        strerrmsg = strresult(1)
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else

                        strresult(1) = "-1"
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If

                    Return strresult

                End If
            ElseIf Operation = "G" Then


                'Fetch From TMPCHGS (Draft)

                strresult = objDrft.FnGetDraft(UniqueId, StrRecPKId)

                Ds = ObjtDll.FnXMLToDS(strresult(1), "")
                Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0).Item("XmlStr"), "")
                ' Writes the requested key back into TBLCONTROLDEF so that a later GC or GF save
                ' reads this draft's key into strPKID.
                Ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = StrRecPKId
                strresult(0) = "-1"
                strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Return strresult
            ElseIf Operation = "U" Then
                'Fetch UnAuthorized Records
                strresult = objAuth.FnGETUnAuth(UniqueId, StrRecPKId)
                Ds = ObjtDll.FnXMLToDS(strresult(1), "")
                Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0).Item("XmlStr"), "")
                ' Refreshes the record-status entries in HeaderCol for the U tag. The status from
                ' FnGETUnAuth is returned as it came.
                ObjRecStatusXml.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, CalTypId, HeaderCol, Operation, StrBrId, "N", "N")
                strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Return strresult

            ElseIf Operation = "H" Then
                'Fetch History
                Dim dstTable As New DataTable
                ' FnSelect_H fills Ds directly. On "-1" the status entries are refreshed.
                ' Otherwise the reply carries status "0" and Ds as FnSelect_H left it.
                strresult = ObjDal.FnSelect_H(UniqueId, StrRecPKId, Ds)
                If strresult(0) = "-1" Then
                    ObjRecStatusXml.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, CalTypId, HeaderCol, Operation, StrBrId, "N", "N")
                    strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    strresult(0) = "-1"
                Else
                    strresult(0) = "0"
                    strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                End If
                Return strresult
            ElseIf Operation = "V" Then
                'View
                strresult = ObjBL.FnChkCallerType(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)
                ' View follows the M rule: a "0" from the caller-type check stops the view with
                ' that check's message.
                If strresult(0) = "0" Then
                    strerrmsg = strresult(1)
                    strresult(0) = "0"
                    strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    'Get Data From Child Table
                    strresult = ObjDal.FnViewSelect(UniqueId, StrCallerType, StrCallerTypeId, strerrmsg, StrLang)
                    If strresult(0) = "-1" Then
                        ' As in M, the rows from FnViewSelect go into the grid column. On failure,
                        ' the text it returns becomes the message.
                        Ds.Tables("TBLCONTROL").Rows(0)("GRDBRDetails_GrdXml") = strresult(1)
                        strresult(0) = "-1"
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        strresult(0) = "0"
                        strerrmsg = strresult(1)
                        strresult(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If
                Return strresult

            End If
        Catch ex As Exception             'Handle Exception
            Throw
        Finally
            ' Closes the local connection opened above. The ObjConDB field is not used in this
            ' method.
            objDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record inside one transaction. Pending unauthorized rows for the
    ''' CallerType|CallerTypeId key are deleted first, then the master record. The transaction
    ''' commits only when both steps return "-1" and rolls back otherwise. The local objAuth and
    ''' HeaderCol shadow the class fields.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim ObjBL As BL.BL_FRWBusnsRuleLink_aspx
        Dim HeaderCol() As Collection
        Dim UniqueId As String
        Dim objDB As New DAComCon
        Dim ObjRecStatusXml As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim UnAuthString As String
        Dim DsDel As New DataSet
        Dim objAuth As New TTUnAuthorized
        Dim StrBrId, OperatorId, ScrId, CalTypId, StrCallerType, StrCallerTypeId, ActDt, DtTime As String
        Dim Operation, ConStr, StrMnuId, StrCtdBy, StrCtdDt As String

        Try
            Dim Result(2) As String
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ConStr = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            DtTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            'Set Unique Id For Multiuser Authentication
            UniqueId = StrMnuId + StrCtdBy + DtTime
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' The caller fields are read from the first table by position, not by name, so the
            ' schema must put the table holding CallerType first.
            StrCallerType = Ds.Tables(0).Rows(0)("CallerType")
            StrCallerTypeId = Ds.Tables(0).Rows(0)("CallerTypeId")

            CalTypId = StrCallerType + "|" + StrCallerTypeId

            objDB.FuncCreateConnection(UniqueId, ConStr)
            objDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.TTReadCommitted)
            ObjDal.ScrXmlSchema = ScrXmlSchema

            'Delete UnAuthorised Records
            Result = objAuth.FnDelUnAuthRecs(UniqueId, StrMnuId, CalTypId, StrBrId)
            ' When the unauthorized delete fails, the master delete is skipped and its message is
            ' returned with status "0".
            If Result(0) = "-1" Then
                'Delete Master Table Records
                Result = ObjDal.FnDelete(UniqueId, StrCallerType, StrCallerTypeId)
                If Result(0) = "-1" Then
                    Result(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", ObjtDll.FNReadResource("P002", StrLang, "MSG"), "")
                Else
                    Result(0) = "0"
                    strerrmsg = Result(1)
                End If
                Result(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
            Else
                Result(0) = "0"
                strerrmsg = Result(1)
                Result(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
            End If

            ' Result(0) is "-1" here only when both deletes succeeded.
            If Result(0) = "-1" Then
                objDB.FuncCommitTransaction(UniqueId)
            Else
                objDB.FuncRollbackTransaction(UniqueId)
            End If

            Return Result
        Catch ex As Exception
            objDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try

    End Function


    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        'Variable Declaration
        Dim UserId, BrCode, OperatorId, StrBrId, ScrId, UniqueId, ActDt, DtTime, Operation, StrConStr As String
        Dim StrMnuId, StrCtdBy, StrCtdDt, StrScrId As String
        Dim HeaderCol() As Collection
        Dim objDB As New DAComCon
        Dim ReturnString(2) As String
        Dim ObjRecStatusXml As New WELNONO.DAL_WELNONO.clsWELNONO

        Try

            ' Reads the header only to build UniqueId from menu, user and evDateTime. No
            ' connection is opened in this method.
            objXMLMsg.FuncGetXMLString(strxml, HeaderCol, Detailds, strerrmsg, ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrConStr = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")

            DtTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            'Set Unique Id For Multiuser Authentication
            UniqueId = StrMnuId + StrCtdBy + DtTime

            ' Replaces the shared Detailds with the list data, which is then returned as XML for
            ' the purpose named in strPurpose.
            Detailds = New DataSet
            ObjRecStatusXml.FuncInitComp()
            Detailds = ObjRecStatusXml.FnRtnListItem(UniqueId, strPurpose, Nothing, Nothing)
            Return ObjtDll.FnDSToXML(Detailds)
        Catch
            Throw
        Finally
        End Try

    End Function

    'Handle Grid

    Public Function FnCallFrmUIEvent(ByVal strxml As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As String)
        'Variable Declaration
        Dim StrLimId, StrLimDesc, OperatorId, ScrId, UniqueId, ActDt, DtTime, StrCallerId, StrCallerTypeId, StrCallerType, ChgPwdFlg, StrStartDay As String
        ' Handles page events. Only a TextChanged event on TXTCallerTypeId does any work. Every
        ' other control and event returns the request XML unchanged with status "-1".
        Dim StrMnuId, StrCtdBy, StrCtdDt As String
        Dim objDB As New DAComCon
        Dim ObjRecStatusXml As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim ObjBL As WELNONO.SAM.BL.BL_FRWBusnsRuleLink_aspx
        Dim objDrft As DAL_Draft
        Dim ConStr, Operation, CallerId As String
        ObjBL = New WELNONO.SAM.BL.BL_FRWBusnsRuleLink_aspx
        objDrft = New DAL_Draft
        Dim Strxml1, StrCallerTypeId1, StrCallerType1 As String
        Dim dsData As New DataSet
        Dim strvalue() As String = New String(2) {}
        Dim BrdId, strSuccessAction, strFailAction, StrStartDt As String

        Try
            Dim strresult(2) As String
            objXMLMsg.FuncGetXMLString(strxml, HeaderCol, Ds, strerrmsg, ScrXmlSchema)

            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")

            ConStr = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            DtTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            'Set Unique Id For Multiuser Authentication
            UniqueId = StrMnuId + StrCtdBy + DtTime
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' The rule fields are read from the first FRW_tBRuleLnk row, so the page XML must
            ' carry that table with at least one row.
            StrCallerType = Ds.Tables("FRW_tBRuleLnk").Rows(0)("CallerType")
            StrCallerTypeId = Ds.Tables("FRW_tBRuleLnk").Rows(0)("CallerTypeId")
            BrdId = Ds.Tables("FRW_tBRuleLnk").Rows(0)("BruleId")
            strSuccessAction = Ds.Tables("FRW_tBRuleLnk").Rows(0)("SuccessAction")
            strFailAction = Ds.Tables("FRW_tBRuleLnk").Rows(0)("FailureAction")
            ' Opens a connection without a transaction, since this path only looks up values and
            ' writes nothing to the database.
            objDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDal.ScrXmlCaption = ScrXmlCaption
            ObjDal.ScrXmlSchema = ScrXmlSchema
            If ctrlname = "TXTCallerTypeId" And Eventname = "TextChanged" Then
                ' Looks up the rule details for the entered caller type and id, passing the
                ' current rule values and the shared schema.
                strvalue = ObjDal.FnGetHeadDetails(UniqueId, StrCallerType, StrCallerTypeId, BrdId, strSuccessAction, strFailAction, strerrmsg, StrLang)
                If strvalue(0) = "-1" Then
                    dsData = ObjtDll.FnXMLToDS(strvalue(1), "")
                    ' Copies BruleId, SuccessAction and FailureAction from the first result row
                    ' over the page's values, so the reply shows the linked rule.
                    Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("BruleId") = dsData.Tables(0).Rows(0).Item("BruleId")
                    Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("SuccessAction") = dsData.Tables(0).Rows(0).Item("SuccessAction")
                    Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("FailureAction") = dsData.Tables(0).Rows(0).Item("FailureAction")
                    strvalue(0) = "-1"
                    strvalue(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return strvalue
                Else

                    ' An empty CallerTypeId means the box was cleared. The data goes back
                    ' unchanged with no error, so clearing the box does not raise a message.
                    If Len(StrCallerTypeId) = 0 Then
                        strvalue(0) = "-1"

                        strvalue(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return strvalue
                    Else
                        ' For a non-empty id with no match, the three rule fields are blanked so
                        ' stale details are not shown, and status "0" carries the lookup's
                        ' message.
                        Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("BruleId") = ""
                        Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("SuccessAction") = ""
                        Ds.Tables("FRW_tBRuleLnk").Rows(0).Item("FailureAction") = ""
                        strvalue(0) = "0"
                        strerrmsg = strvalue(1)
                        strvalue(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                End If
            Else

                ' Any other control or event returns the request itself as the reply.
                strvalue(0) = "-1"
                strvalue(1) = strxml
            End If
            Return strvalue
        Catch ex As Exception
            'Handle Exception
            Throw

        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

    'Regarding Set To DB
    Public Function FnInsert(ByVal strXml As String) As String
        ' Inserts the record held in Detailds into the main table. When the menu requires
        ' approval, it also stores the record as an unauthorized entry. It relies on UniqueId and
        ' Detailds having been set by FnSetToDB. Parsing strXml refreshes the header fields and
        ' the shared HeaderCol. A failed main insert sets ErrorFlag to 1.
        Dim Detail As String
        Dim Result(3), ResultSet(2), IsAthExists, IsHistoryExists, StrRestoreStatus As String
        Dim StrCallerType, StrCallerTypeId As String
        Dim TransDs As DataSet
        Dim objAth(1) As String
        Try
            Dim ObjResult(1) As String

            ' These variables first hold the column names and are then overwritten with the values
            ' read from those columns.
            StrCallerType = "CallerType"
            StrCallerTypeId = "CallerTypeId"
            Dim Resultset1(2) As String
            'FuncGetXMLString works opposite to FuncSetXMLString
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, TransDs, strerrmsg, ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")

            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            Dim ActDate As String = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            Detail = Detailds.GetXml
            Detail = ObjtDll.FnDSToXML(Detailds)
            StrCallerType = Detailds.Tables(0).Rows(0).Item(StrCallerType)
            StrCallerTypeId = Detailds.Tables(0).Rows(0).Item(StrCallerTypeId)
            Dim CalTypeId As String = StrCallerType + "|" + StrCallerTypeId
            ' A "0" from FnChkApprv means no approval step, so FnIsHistory decides whether history
            ' is kept. Any other value forces IsHistoryExists to "N".
            objAth = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If objAth(0) = "0" Then
                IsHistoryExists = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                IsHistoryExists = "N"
            End If
            Result = ObjDal.FnInsert(UniqueId, Detail, StrScrId, IsHistoryExists, StrCtdBy, StrCtdDt)
            If Result(0) = "0" Then
                ErrorFlag = 1
            Else
                ' On the approval path IsHistoryExists was set to "N", so the inner test holds.
                ' Each branch below makes the same FnInsertUnAuth call. A non-empty ParentMnuId
                ' only adds the FnFetchFrmUnAuth lookup in front of it.
                If objAth(0) <> "0" Then
                    If IsHistoryExists = "N" Then
                        If Not _ParentMnuId = "" Then
                            ResultSet = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId)
                            If ResultSet(0) = "0" Then
                                ResultSet = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId, "", StrCtdBy, StrCtdDt, Detail)
                                If Not (ResultSet(0) = "-1") Then
                                    ObjResult(1) = "0"
                                End If
                            Else
                                ResultSet = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId, "", StrCtdBy, StrCtdDt, Detail)
                                If Not (ResultSet(0) = "-1") Then
                                    ObjResult(1) = "0"
                                End If
                            End If
                        Else
                            ResultSet = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId, "", StrCtdBy, StrCtdDt, Detail)
                            If Not (ResultSet(0) = "-1") Then
                                ObjResult(1) = "0"
                            End If
                        End If
                    End If
                End If

            End If
            ' The reply XML is built into ResultSet but never returned. Callers read nothing from
            ' this function's return value.
            ResultSet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, TransDs, strerrmsg)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates the record in Detailds using the header fields set by FnSetToDB. When approval is
    ''' required, the change goes to the unauthorized store: a new entry is inserted if none exists,
    ''' otherwise the existing one is updated. The main-table update then runs with status "N" and
    ''' last argument "Y". Without approval, the update runs directly with "N". ErrorFlag is set
    ''' when the DAL update, or a new unauthorized insert, does not return "-1".
    ''' </summary>
    Public Function FnUpdate() As String
        Dim Detail As String
        Dim Result(3) As String
        Dim StrRestoreStatus, StrCallerType, StrCallerTypeId As String
        Dim StrStatus, IsHistoryExists As String
        Dim objAth(1) As String
        Dim ResultSet(1) As String
        Try
            StrCallerType = "CallerType"
            StrCallerTypeId = "CallerTypeId"
            Detail = ObjtDll.FnDSToXML(Detailds)
            StrCallerType = Detailds.Tables(0).Rows(0).Item(StrCallerType)
            StrCallerTypeId = Detailds.Tables(0).Rows(0).Item(StrCallerTypeId)
            Dim CalTypeId As String = StrCallerType + "|" + StrCallerTypeId
            objAth = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If Not objAth(0) = "0" Then
                ResultSet = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId)
                If ResultSet(0) = "0" Then
                    ResultSet = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId, "", StrCtdBy, StrCtdDt, Detail)
                    If ResultSet(0) <> "-1" Then ErrorFlag = 1
                Else
                    ' An existing unauthorized entry is overwritten with the new body. This call's
                    ' result is not checked.
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, CalTypeId, StrBrId, "", Detail, StrCtdBy, StrCtdDt)
                End If
                StrStatus = "N"
                Result = ObjDal.FnUpdate(UniqueId, Detail, StrScrId, StrStatus, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                Result = ObjDal.FnUpdate(UniqueId, Detail, StrScrId, StrStatus, StrCtdBy, StrCtdDt, Operation, "N")
            End If
            If Result(0) <> "-1" Then ErrorFlag = 1
        Catch ex As Exception 'Handle Exception
            Throw

        End Try

    End Function


    'Draft
    Public Function FnDraftConfirm(ByVal strXml As String) As String

        ' The draft delete runs whether or not FnInsert set ErrorFlag.
        FnInsert(strXml)
        objDrft.FnDeleteDraft(UniqueId, strPKID)
    End Function

    Public Function FnInsertDraft() As String
        'Variable Declaration
        Dim Result(3), StrPrId, StrCallerTypeId, StrCallerType, CalTypId As String
        StrCallerTypeId = "CallerTypeId"
        StrCallerType = "CallerType"
        ' The key of the draft comes from TBLCONTROLDEF.HDU_PK_ID. Deleting by that key before
        ' inserting lets the same routine serve both the first save and later draft updates.
        StrPrId = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        StrCallerTypeId = Detailds.Tables(0).Rows(0).Item(StrCallerTypeId)
        StrCallerType = Detailds.Tables(0).Rows(0).Item(StrCallerType)
        ' This key is joined as CallerTypeId|CallerType, so X and 12 give 12|X, the opposite order
        ' from the other methods.
        CalTypId = StrCallerTypeId + "|" + StrCallerType
        objDrft.FnDeleteDraft(UniqueId, StrPrId)
        Result = objDrft.FnInsertDraft(UniqueId, StrMnuId, CalTypId, StrBrId, "", ObjtDll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function

    Public Function FnUpdateDraft() As String
        ' Delegates entirely to FnInsertDraft, which does the delete-then-insert.
        FnInsertDraft()

    End Function


    Public Function FnDraftUpdate() As String
        ' Delegates to FnInsertDraft in the same way as FnUpdateDraft.
        FnInsertDraft()

    End Function


    'Reject
    Public Function FnReject() As String
        'Variable Declaration
        Dim IsHistoryExists As String
        ' Rejects the pending change for the CallerType|CallerTypeId key. It marks the change
        ' rejected in the authorization store, rewrites the main record from Detailds, and then
        ' removes the unauthorized entry.
        Dim Result(3), StrCallerType, StrCallerTypeId, CalTypId, StrRestoreStatus As String
        Dim objAth(1) As String

        StrCallerType = Detailds.Tables(0).Rows(0).Item("CallerType")
        StrCallerTypeId = Detailds.Tables(0).Rows(0).Item("CallerTypeId")
        CalTypId = StrCallerType + "|" + StrCallerTypeId
        IsHistoryExists = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        Result = objAuth.FnReject(UniqueId, StrMnuId, CalTypId, StrBrId)
        ' Result is replaced here, so the message below depends only on this update and not on the
        ' outcome of objAuth.FnReject.
        Result = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Detailds), StrScrId, IsHistoryExists, StrCtdBy, StrCtdDt, Operation, "N")
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, CalTypId, StrBrId)
        If Result(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
        End If
        ' The message text is read for en-US rather than StrLang. P004 is used on success and E001
        ' otherwise.
        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
    End Function


    'Approve
    Public Function FnApprove() As String
        ' Approves the pending change for the CallerType|CallerTypeId key and chooses the message
        ' code from the approval status. The record is written to the main table only when status
        ' "1" is returned.
        Dim Result(3), StrCallerType, UnAuthString, StrCallerTypeId, CalTypId, StrRestoreStatus As String
        Dim IsHistoryExists As String
        Dim objAth(1) As String
        Try
            StrCallerType = "CallerType"
            StrCallerTypeId = "CallerTypeId"
            Dim caltypeVal As String = Detailds.Tables(0).Rows(0).Item(StrCallerType)
            Dim CalTypeId As String = Detailds.Tables(0).Rows(0).Item(StrCallerTypeId)
            CalTypId = caltypeVal + "|" + CalTypeId
            IsHistoryExists = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ' FnIsHistory is still called, but this line overrides its answer, so the main-table
            ' update below always receives "Y".
            IsHistoryExists = "Y"

            Result = objAuth.FnApprove(UniqueId, StrMnuId, CalTypId, StrBrId, StrCtdBy, StrCtdDt)
            If Result(0) = "1" Then
                UnAuthString = Result(1)
                ' Decoding takes two steps: the first cell of the first row in the returned
                ' dataset holds the approved record's XML. That XML replaces the shared Ds, and
                ' its serialized form goes to the main-table update.
                Ds = ObjtDll.FnXMLToDS(UnAuthString, "")
                Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0).Item(0), "")
                Result = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Ds), StrScrId, IsHistoryExists, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, CalTypId, StrBrId)
                If Result(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If

            ElseIf Result(0) = "2" Then
                StrMsgId = "P003"
                Result(0) = "-1"
            ElseIf Result(0) = "3" Then
                ' Statuses "3" and "5" both map to P007, and "4" maps to P008. For any other
                ' status, StrMsgId keeps whatever value the field already held.
                StrMsgId = "P007"

            ElseIf Result(0) = "4" Then
                StrMsgId = "P008"
            ElseIf Result(0) = "5" Then
                StrMsgId = "P007"
            End If
            ' Appends the chosen message, read for en-US. No branch in this method sets ErrorFlag.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

        Catch ex As Exception
            Throw
        End Try

    End Function


End Class
End Namespace
