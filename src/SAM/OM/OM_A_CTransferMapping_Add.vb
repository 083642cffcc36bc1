' Handles the server side of a transfer-mapping maintenance screen. Each public entry point parses
' the request XML into a header collection and a dataset, opens a database connection keyed by a
' per-request id, and works from values in the header. FnFetchFrmDB and FnSetToDB branch on the
' header's operation tag: the first loads saved records, drafts, pending unauthorized entries or
' history, and the second runs inserts, modifies, draft saves, approvals and rejections inside one
' transaction. The write helpers read instance fields that FnSetToDB fills (Detailds, HeaderCol,
' UniqueId, StrMnuId, StrCtdBy and others), so they only work after it has parsed the request.
' Results come back as string arrays with a status in slot 0, where "-1" means success and "0"
' failure, and the re-serialized response XML in slot 1.
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL

Namespace SAM.OM
    Partial Public Class OM_A_CTransferMapping_Add
        Private OBjBL As New BL_A_CTransferMapping_Add
        Private StrMsgId As String
        ''' <summary>
        ''' Draft or pending-record key taken from TBLCONTROLDEF.HDU_PK_ID by FnSetToDB.
        ''' FnDraftConfirm deletes the draft under this key after confirming it.
        ''' </summary>
        Private strPKID As String
        Private StrMnuId As String
        Private StrScrId As String
        Private StrCtdBy As String
        Private StrCtdDt As String
        Private StrBrId As String
        Private Operation As String
        ''' <summary>
        ''' Key under which DAComCon tracks the connection and transaction. FnSetToDB builds it from
        ''' the screen id, user id and evDateTime, and the helpers it calls pass this same value, so
        ''' their calls go to the connection it opened.
        ''' </summary>
        Private UniqueId As String
        Private ConStr As String
        Private StrLang As String
        Private XMLString As String
        Private strerrmsg As String
        ''' <summary>
        ''' Holds 0 or 1. Only FnSetToDB resets it and only FnInsert raises it, so FnDraftConfirm
        ''' inherits FnInsert's result while the other helpers leave it at 0.
        ''' </summary>
        Private ErrorFlag As String
        ''' <summary>
        ''' Response array shared by FnSetToDB: slot 0 is the status and slot 1 the response XML. A
        ''' BL call replaces the whole array, so after such a call it holds exactly what that call
        ''' returned.
        ''' </summary>
        Private ReturnString(2) As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' Schema handed to FuncGetXMLString on every parse and copied onto the BL and DAL objects
        ''' before they are used.
        ''' </summary>
        Private _ScrXmlSchema As String

        ''' <summary>
        ''' When non-empty, FnInsert first looks up an existing unauthorized entry for the record
        ''' before it writes a new one.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String


        'Parent XML Data
        Private _ParentXML As String

        'Public Property Declarations
        Public Property ParentScrId() As String
            Get
                Return (_ParentScrId)
            End Get
            Set(value As String)
                _ParentScrId = value
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return (_ParentMnuId)
            End Get
            Set(value As String)
                _ParentMnuId = value
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                Return (_ParentXML)
            End Get
            Set(value As String)
                _ParentXML = value
            End Set
        End Property

        Public Property ScrXmlCaption() As String
            Get
                Return (_ScrXmlCaption)
            End Get
            Set(value As String)
                _ScrXmlCaption = value
            End Set
        End Property

        Public Property ScrXmlSchema() As String
            Get
                Return (_ScrXmlSchema)
            End Get
            Set(value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        ''' <summary>
        ''' Request dataset filled by FnSetToDB. FnInsert, FnUpdate, FnInsertDraft, FnReject and
        ''' FnApprove read the record from its first table, so it must already be parsed when they
        ''' run.
        ''' </summary>
        Dim Detailds As New DataSet

        ''' <summary>
        ''' Header values parsed from the request; the Fn...Value helpers read and change entries by
        ''' name, such as evMnuId or evOprtnTag.
        ''' </summary>
        Dim HeaderCol() As Collection 'Header Control data in Collection
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim ObjtDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim ObjDal As New clsDAL_A_CTransferMapping_Add
        ''' <summary>
        ''' Dataset shared by the fetch, delete and UI-event paths and also replaced inside
        ''' FnApprove; whatever it holds when FuncSetXMLString runs becomes the response body.
        ''' </summary>
        Dim Ds As New DataSet


        ''' <summary>
        ''' Builds the screen's initial state by parsing the request and echoing it back with the
        ''' operator's branch filled in. Its locals shadow the fields of the same names, so it
        ''' leaves instance state untouched apart from StrBrId.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
            Dim Detailds As New DataSet
            Dim HeaderCol() As Collection 'Header Control data in Collection
            Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim ErrorMsg As String
            Try
                Dim retString(2) As String
                Detailds.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Detailds, ErrorMsg, _ScrXmlSchema)

                '>>Get a Branch Name 
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                ' Requires TBLCONTROL to hold at least one row. The branch id is written there
                ' before serializing, so it reaches the screen in the response XML.
                Detailds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrBrId

                ' Initialisation has no failure path of its own, so it always reports success
                ' here; only exceptions signal failure.
                retString(0) = "-1"
                retString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, ErrorMsg)
                Return retString
            Catch ex As Exception
                Throw
            Finally
                Detailds = Nothing
                HeaderCol = Nothing
                objXMLMsg = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Loads data for the screen according to the operation tag: "M" modify, "N" new-id checks,
        ''' "G" draft, "U" unauthorized entry, "H" history and "V" view. Each branch builds its own
        ''' response and returns. The local ReturnString shadows the field, so FnSetToDB's shared
        ''' array is not touched here.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
            Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
            Dim StrOprtnType As String
            Dim strPrdid As String
            Dim StrOpTag As String
            Dim StrMnuId As String
            Dim StrCtdBy As String
            Dim StrCtdDt As String
            Dim UniqueId As String
            Dim strConStr As String
            Dim StrTrfMapngID As String
            Dim ObjDRFTDAL As New WELNONOFRW.FRW.TTDraft.DAL_Draft
            Dim ObjMnuBL As New BL_A_CTransferMapping_Add
            Dim ObjDataLayer As New DAL_WELNONO.clsWELNONO

            Dim strPKID As String
            Dim OprtnTypeID As String
            Dim ReturnArr(2) As String
            Try
                Dim ReturnString(2) As String
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
                StrOpTag = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
                ' Requires TBLCONTROLDEF to have a row; this key is used by the draft ("G"),
                ' unauthorized ("U") and history ("H") lookups.
                strPKID = Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strConStr = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                ' StrCtdDt is overwritten with evDateTime, so UniqueId holds the request timestamp
                ' rather than the login date. For example, menu M1, user U7 and timestamp T1 give
                ' M1U7T1.
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                UniqueId = StrMnuId & StrCtdBy & StrCtdDt
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
                ' Operation id of the mapping the screen asks about; the "M", "N", "V" checks and
                ' lookups are keyed by it.
                StrTrfMapngID = Ds.Tables("SAM_tBusnsAcctTrfmapng").Rows(0)("OprtnID")
                ' Opened before any branch runs and closed in Finally under the same UniqueId,
                ' whichever branch returns.
                ObjDB.FuncCreateConnection(UniqueId, strConStr)
                OprtnTypeID = Ds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnTypeID")
                StrOprtnType = Ds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnType")
                strPrdid = Ds.Tables("SAM_tBusnsOprtnMst").Rows(0)("PrdID")

                objAuth.FuncInitComp()

                StrTrfMapngID = Ds.Tables("SAM_tBusnsAcctTrfmapng").Rows(0)("OprtnID")

                ' ObjMnuBL is created fresh for each call, so it needs the caption and schema
                ' copied in before its checks build messages or parse XML.
                ObjMnuBL.ScrXmlCaption = _ScrXmlCaption
                ObjMnuBL.ScrXmlSchema = _ScrXmlSchema
                ' Modify needs three stages: the id must pass FnChkOperationID, then a pending
                ' unauthorized entry is preferred over the saved record if one exists.
                If StrOpTag = "M" Then
                    ' A "0" status means the id fails the check, and its message in slot 1 is
                    ' returned to the screen instead of data.
                    ReturnString = ObjMnuBL.FnChkOperationID(UniqueId, StrTrfMapngID, strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return ReturnString
                    End If
                    'A unauthorised check is needed for modify
                    ReturnString = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrTrfMapngID, StrBrId)
                    ' Status "6" from the unauthorized lookup produces message P010. Slot 0 keeps
                    ' "6", so the caller sees neither "-1" nor "0".
                    If ReturnString(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", ObjtDll.FNReadResource("P010", StrLang, "MSG"), "")
                        ReturnString(1) = strerrmsg
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return ReturnString

                    ElseIf ReturnString(0) <> "0" Then

                        ' When the head status is found, SendToEdit, LstModBy and LstModDt are
                        ' copied into the header so they go back with the response.
                        ReturnArr = ObjDal.FuncGetheadStatus(UniqueId, StrTrfMapngID)
                        If ReturnArr(0) = "-1" Then
                            Dim tempds As New DataSet
                            tempds = ObjtDll.FnXMLToDS(ReturnArr(1), "")
                            '>>If SendToEdit is 1, then the record status of the audit table will be disabled in xml.And the hidden field is modifiedby ad modifieddt is stored in xml.
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", tempds.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", tempds.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", tempds.Tables(0).Rows(0)("LstModDt"))
                            tempds = Nothing
                        End If
                        ' The unauthorized entry arrives as XML whose first table's first row
                        ' holds another XML document in its XmlStr column, so it is parsed twice
                        ' to reach the stored record.
                        Ds = ObjtDll.FnXMLToDS(ReturnString(1), "")
                        Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                        ' Runs before serialization, so any record-status values it puts into
                        ' HeaderCol appear in the response.
                        ObjDataLayer.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, StrTrfMapngID, HeaderCol, StrOpTag, StrBrId, "N", "N")

                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                        Return ReturnString
                    ElseIf ReturnString(0) = "0" Then
                        '>>Goes to Normal Fetch
                        ReturnString = ObjDal.FnSelect(UniqueId, StrTrfMapngID)
                        ' Normal fetch: the mapping rows come back as grid XML and are stored in
                        ' TBLCONTROL.OPGRD_GrdXml for the screen's grid.
                        Ds.Tables("TBLCONTROL").Rows(0)("OPGRD_GrdXml") = ReturnString(1)
                        ReturnString(0) = "-1"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return ReturnString
                    End If

                ElseIf StrOpTag = "N" Then
                    ' For a new entry, "-1" means the id already exists, which is reported back
                    ' with status "0" and the returned message.
                    ReturnString = ObjMnuBL.FnChkOperationIDExixts(UniqueId, StrTrfMapngID, strerrmsg, StrLang)
                    If ReturnString(0) = "-1" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "0" Then
                        ' Only an id that does not exist yet is checked for validity. A "0" status
                        ' means it is invalid, and its slot-1 text becomes the message.
                        ReturnString = ObjMnuBL.FnChkOperationIDValid(UniqueId, StrTrfMapngID, strerrmsg, StrLang)
                        If ReturnString(0) = "0" Then
                            strerrmsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Else
                            ' Slot 0 keeps the status returned by FnChkOperationIDValid. If the
                            ' existence check returns neither "-1" nor "0", no branch returns and
                            ' the function ends with Nothing.
                            ReturnString(1) = "-1"
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        End If
                        Return ReturnString
                    End If
                ElseIf StrOpTag = "G" Then
                    ' Draft fetch by HDU_PK_ID; the draft text wraps the saved screen XML in an
                    ' XmlStr column, hence the second parse.
                    ReturnString = ObjDRFTDAL.FnGetDraft(UniqueId, strPKID)
                    Ds = ObjtDll.FnXMLToDS(ReturnString(1), "")
                    Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                    ' The draft XML may not carry the key, so it is written back. That lets a
                    ' later GC or GF save find and replace this same draft.
                    Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return ReturnString
                ElseIf StrOpTag = "U" Then
                    ' Loads a pending unauthorized entry by HDU_PK_ID, unwrapping the inner XmlStr
                    ' document as in the modify path.
                    ReturnString = objAuth.FnGETUnAuth(UniqueId, strPKID)
                    Ds = ObjtDll.FnXMLToDS(ReturnString(1), "")
                    Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                    ObjDataLayer.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, StrTrfMapngID, HeaderCol, StrOpTag, StrBrId, "N", "N")
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return ReturnString
                ElseIf StrOpTag = "H" Then
                    Dim tempds As New DataSet
                    Dim ReturnValue(2) As String
                    ' History rows are read by HDU_PK_ID. The grid is filled only when FnSelect_H
                    ' succeeds, but the response is rebuilt and reported as "-1" either way.
                    ReturnValue = ObjDal.FnSelect_H(UniqueId, strPKID)
                    If ReturnValue(0) = "-1" Then
                        Ds.Tables("TBLCONTROL").Rows(0)("OPGRD_GrdXml") = ReturnValue(1)
                        ReturnString(0) = "-1"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If
                    ObjDataLayer.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, StrTrfMapngID, HeaderCol, StrOpTag, StrBrId, "N", "N")
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    ReturnString(0) = "-1"
                    Return ReturnString

                ElseIf StrOpTag = "V" Then
                    ' View first applies the same FnChkOperationID check as modify and returns its
                    ' message with status "0" when the check fails.
                    ReturnString = ObjMnuBL.FnChkOperationID(UniqueId, StrTrfMapngID, strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Else
                        ' On success the view rows fill OPGRD_GrdXml. On failure the slot-1 text
                        ' becomes the message and the status is "0".
                        ReturnString = ObjDal.FnViewSelect(UniqueId, StrTrfMapngID, strerrmsg, StrLang)
                        If ReturnString(0) = "-1" Then
                            Ds.Tables("TBLCONTROL").Rows(0)("OPGRD_GrdXml") = ReturnString(1)
                            ReturnString(0) = "-1"
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Else
                            ReturnString(0) = "0"
                            strerrmsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        End If
                    End If
                    ' A tag outside M, N, G, U, H and V matches no branch, so the function reaches
                    ' its end and returns Nothing.
                    Return ReturnString
                End If
            Catch
                Throw
            Finally
                ' Closes the connection by UniqueId even after an early Return or an exception.
                ObjDB.FuncCloseConnection(UniqueId)
            End Try
        End Function

        '<<<<<<<<<<<-----Function to Set the Updates on The DataBase ---->>>>>>>>>>>'
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            ' Saves changes for the tag in evOprtnTag: "NC" new, "MC" modify, "GC" confirm draft,
            ' "NF"/"GF" save draft, "R" reject and "A" approve. All of these run inside one
            ' transaction, which is committed or rolled back according to ErrorFlag.
            Dim StrOprtnType As String
            Dim strPrdid As String
            Dim OprtnTypeID As String
            Dim StrDateTime As String
            Try
                Dim StrOprId As String
                Dim ObjSetBL As New BL_A_CTransferMapping_Add
                ' ErrorFlag lives on the instance, so it is reset on every call. FnInsert sets it
                ' to 1 when the DAL or unauthorized insert fails, and the check below then rolls
                ' back instead of committing.
                ErrorFlag = 0
                XMLString = strXml
                ' Fills the Detailds and HeaderCol fields; every helper called below reads the
                ' record from them instead of parsing strXml again.
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Detailds, strerrmsg, ScrXmlSchema)
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                StrDateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
                ' The operation id is read from the first table of the request dataset, the same
                ' place FnInsert, FnUpdate and the others take their key.
                StrOprId = Detailds.Tables(0).Rows(0)("OprtnID")
                OprtnTypeID = Detailds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnTypeID")
                StrOprtnType = Detailds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnType")
                strPrdid = Detailds.Tables("SAM_tBusnsOprtnMst").Rows(0)("PrdID")
                ' Stored in the field so FnDraftConfirm can delete the draft it is confirming.
                strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Built from the screen id, not the menu id. Screen S10, user U7 and timestamp T1
                ' give S10U7T1, while FnFetchFrmDB would build M1U7T1 for menu M1.
                UniqueId = StrScrId & StrCtdBy & StrDateTime
                ConStr = objBbkConfig.GetCnStr
                ObjDB.FuncCreateConnection(UniqueId, ConStr)
                ' Begun before any check or write, so every branch below runs inside this
                ' transaction.
                ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.IsolationLevel_ReadCommitted)
                ' The default status is "-1". The early-return checks and a failed insert switch
                ' it to "0".
                ReturnString(0) = "-1"

                ObjSetBL.ScrXmlCaption = _ScrXmlCaption
                ObjSetBL.ScrXmlSchema = _ScrXmlSchema

                If Operation = "NC" Then
                    '>> Check the Same Operation ID which is already exists or Not
                    ReturnString = ObjSetBL.FnChkComIDExist(UniqueId, StrOprId, strerrmsg, StrLang)

                    ' "-1" means the id already exists. The method returns "0" with that message
                    ' before writing anything, and Finally still closes the connection.
                    If ReturnString(0) = "-1" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    End If
                    ' FnInsert reports failure only through ErrorFlag; its return value is not
                    ' used.
                    FnInsert(strXml)
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")
                    Else
                        ReturnString(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", StrLang, "MSG"), "")
                    End If
                ElseIf Operation = "MC" Then
                    '>> Check the Operation ID which is already Deleted or Not
                    ReturnString = ObjSetBL.FnChkOperationID(UniqueId, StrOprId, strerrmsg, StrLang)

                    ' "0" means the id cannot be modified. Its message goes back with status "0",
                    ' and nothing is written.
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    End If
                    ' FnUpdate never sets ErrorFlag, so this branch reports P001 and commits
                    ' unless an exception is thrown.
                    FnUpdate()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", ObjtDll.FNReadResource("P001", StrLang, "MSG"), "")
                    ReturnString(0) = "-1"
                ElseIf Operation = "GC" Then
                    ' Confirming a draft inserts the record like "NC" and then removes the draft;
                    ' ErrorFlag from that insert picks P006 or E001.
                    FnDraftConfirm(strXml)
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")
                    Else
                        ReturnString(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", StrLang, "MSG"), "")
                    End If
                ElseIf Operation = "NF" Then
                    ' Draft saves write only to the draft store and keep the default "-1" status.
                    FnInsertDraft()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")
                ElseIf Operation = "GF" Then
                    ' Saving over an existing draft uses the same delete-then-insert as a new
                    ' draft.
                    FnUpdateDraft()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")
                ElseIf Operation = "R" Then
                    ' FnReject appends its own P004 or E001 message. The status stays "-1" because
                    ' ErrorFlag is not changed.
                    FnReject()
                ElseIf Operation = "A" Then
                    ' FnApprove picks its message from the approval status. As with reject, slot 0
                    ' stays "-1" and the transaction commits.
                    FnApprove()
                End If
                ' Only FnInsert can set ErrorFlag to 1, so rollback here happens only for "NC" or
                ' "GC" insert failures; a tag that matches no branch commits with nothing written.
                If ErrorFlag = 0 Then
                    ObjDB.FuncCommitTransaction(UniqueId)
                Else
                    ObjDB.FuncRollbackTransaction(UniqueId)
                End If
                ' The response is built from the submitted Detailds plus the accumulated messages,
                ' not from a reread of the database.
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                Return ReturnString
            Catch ex As Exception
                ' Any exception from parsing, checks or writes undoes the transaction before it is
                ' rethrown.
                ObjDB.FuncRollbackTransaction(UniqueId)
                Throw
            Finally
                ObjDB.FuncCloseConnection(UniqueId)
            End Try
        End Function
        ''' <summary>
        ''' Deletes a mapping in two steps: pending unauthorized entries first, then the main
        ''' record. The transaction commits only when the final status is "-1".
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
            Dim DelDs As New DataSet
            Dim HeaderCol() As Collection
            Dim StrCtdDt As String
            Dim StrOpTag As String
            Dim StrBrId As String
            Dim strConStr As String
            Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
            Dim StrCtdBy As String
            Dim UniqueId As String
            Dim ObjDataLayer As New DAL_WELNONO.clsWELNONO
            Dim ObjUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
            Dim StrMnuId As String
            'Getting data from Xml file
            Try

                Dim StrTrfMapngIDId As String
                Dim strReturnVal(2) As String
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
                StrOpTag = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
                strConStr = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                ' Uses the menu id in its key like FnFetchFrmDB, with StrCtdDt holding evDateTime.
                UniqueId = StrMnuId & StrCtdBy & StrCtdDt
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
                ' Reads the operation id from the first table of the request, so the first table
                ' must be the mapping record.
                StrTrfMapngIDId = Ds.Tables(0).Rows(0)("OprtnID")
                ObjDB.FuncCreateConnection(UniqueId, strConStr)
                ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.IsolationLevel_ReadCommitted)
                ObjDal.ScrXmlSchema = ScrXmlSchema

                'Code to Delete Unauthorized
                strReturnVal = ObjUnAuth.FnDelUnAuthRecs(UniqueId, StrMnuId, StrTrfMapngIDId, StrBrId)
                ' FnDelete runs only when the unauthorized delete returns "-1". On any other
                ' status the main record is left alone, and that call's slot-1 text becomes the
                ' message.
                If strReturnVal(0) = "-1" Then 'Unauth record available and deleted
                    strReturnVal = ObjDal.FnDelete(UniqueId, StrTrfMapngIDId)
                End If
                ' For example, "-1" from both deletes yields P002 and a commit; "0" from
                ' FnDelUnAuthRecs yields status "0" and a rollback.
                If strReturnVal(0) = "-1" Then
                    strReturnVal(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", ObjtDll.FNReadResource("P002", StrLang, "MSG"), "")
                    strReturnVal(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                Else
                    strReturnVal(0) = "0"
                    strerrmsg = strReturnVal(1)
                    strReturnVal(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                End If

                If strReturnVal(0) = "-1" Then
                    ObjDB.FuncCommitTransaction(UniqueId)
                Else
                    ObjDB.FuncRollbackTransaction(UniqueId)
                End If
                Return (strReturnVal)
            Catch ex As Exception
                ObjDB.FuncRollbackTransaction(UniqueId)
                Throw

            Finally
                ObjDB.FuncCloseConnection(UniqueId)
            End Try
        End Function
        ''' <summary>
        ''' Handles control events sent from the screen; it needs a FRW_tBRuleLnk row in the request
        ''' and opens a connection keyed by menu id, user and timestamp.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal strxml As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As String)

            Dim strDetailds As New DataSet
            Dim GLHeadId As String
            Dim StrScrId As String
            Dim UniqueId As String
            Dim StrCtdBy As String
            Dim StrCtdDt As String
            Dim StrOpTag As String
            Dim strConStr As String
            Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
            Dim ObjMnuBL As New BL_A_CTransferMapping_Add
            Dim ObjDRFTDAL As New WELNONOFRW.FRW.TTDraft.DAL_Draft
            Dim ObjDataLayer As New DAL_WELNONO.clsWELNONO
            Try
                Dim rtnstr(2) As String
                objXMLMsg.FuncGetXMLString(strxml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)
                StrOpTag = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
                strConStr = objBbkConfig.GetCnStr
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                ' StrScrId here holds evMnuId, so this key matches the one FnFetchFrmDB builds.
                UniqueId = StrScrId & StrCtdBy & StrCtdDt
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
                ' Throws if the request has no FRW_tBRuleLnk table or that table has no rows.
                GLHeadId = Ds.Tables("FRW_tBRuleLnk").Rows(0)("GLHeadId")
                ObjDB.FuncCreateConnection(UniqueId, strConStr)
                ObjDal.ScrXmlCaption = ScrXmlCaption
                ObjDal.ScrXmlSchema = ScrXmlSchema
                If ctrlname = "TXTGLHeadId" And Eventname = "TextChanged" Then
                    If rtnstr(0) = "-1" Then
                        strDetailds = ObjtDll.FnXMLToDS(rtnstr(1), "")
                    End If
                Else
                    ' Any control or event other than TXTGLHeadId's TextChanged is answered with
                    ' success and the unchanged request XML.
                    rtnstr(0) = "-1"
                    rtnstr(1) = strxml
                End If

                Return rtnstr

            Catch ex As Exception
                Throw
            Finally
                ObjDB.FuncCloseConnection(UniqueId)
            End Try
        End Function

        ''' <summary>
        ''' Writes a new mapping through the DAL and, when FnChkApprv returns anything other than
        ''' "0", also records an unauthorized entry. Failure is reported only by setting ErrorFlag
        ''' to 1, which FnSetToDB reads afterwards.
        ''' </summary>
        Public Function FnInsert(ByVal strXml As String) As String
            Try
                Dim PBXOpr_HDR_Array(3) As String
                Dim StrCrValue As String
                Dim StrValColsToInsert(2) As String
                Dim PkColName, PkColvalue As String
                Dim strParAry(1) As String
                Dim ERetunVal As String
                Dim InsDs As DataSet
                Dim StrDateTime As String

                PkColName = "OprtnID"
                Dim strFetcedAry(2) As String
                Dim RecModify As String

                ' InsDs is used only for the final serialization; the inserted data itself comes
                ' from the Detailds field.
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, InsDs, strerrmsg, _ScrXmlSchema)
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                StrDateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                StrCrValue = Detailds.GetXml()
                ' The XML written to the database and to the unauthorized store is the whole
                ' request dataset as FnSetToDB parsed it.
                StrCrValue = ObjtDll.FnDSToXML(Detailds)
                PkColvalue = Detailds.Tables(0).Rows(0)(PkColName)
                ' A "0" status takes the direct path, where FnIsHistory decides the history flag;
                ' any other status forces "N" and adds the unauthorized entry below.
                PBXOpr_HDR_Array = objAuth.FnChkApprv(UniqueId, StrMnuId)
                If PBXOpr_HDR_Array(0) = "0" Then
                    RecModify = FnIsHistory(UniqueId, StrScrId, StrMnuId)
                Else
                    RecModify = "N"
                End If
                StrValColsToInsert = ObjDal.FnInsert(UniqueId, StrCrValue, StrScrId, RecModify, StrCtdBy, StrCtdDt)
                ' When the DAL insert fails, no unauthorized entry is written and FnSetToDB will
                ' roll back.
                If StrValColsToInsert(0) = "0" Then
                    ErrorFlag = 1
                Else
                    If PBXOpr_HDR_Array(0) <> "0" Then
                        ' The unauthorized entries below are keyed by menu id.
                        ' With a parent menu set, the existing unauthorized record for this key is
                        ' looked up first.
                        If _ParentMnuId <> "" Then
                            ' With a parent menu, the existing unauthorized entry for this id and
                            ' branch is fetched first; a "0" status means none was found.
                            strFetcedAry = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId)
                            If strFetcedAry(0) = "0" Then
                                strFetcedAry = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId, "", StrCtdBy, StrCtdDt, StrCrValue)
                                If strFetcedAry(0) = "-1" Then
                                    If strFetcedAry(0) <> "-1" Then
                                        ERetunVal = "0"
                                        ErrorFlag = 1
                                    End If
                                Else
                                    ERetunVal = "0"
                                    ErrorFlag = 1
                                End If
                            Else
                                strFetcedAry = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId, "", StrCtdBy, StrCtdDt, StrCrValue)
                                If strFetcedAry(0) <> "-1" Then
                                    ERetunVal = "0"
                                    ErrorFlag = 1
                                End If
                            End If
                        Else
                            ' Without a parent menu the entry is inserted directly, and any status
                            ' other than "-1" marks the insert as failed.
                            strFetcedAry = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId, "", StrCtdBy, StrCtdDt, StrCrValue)
                            If strFetcedAry(0) <> "-1" Then
                                ERetunVal = "0"
                                ErrorFlag = 1
                            End If
                        End If
                    End If
                End If
                strParAry(1) = objXMLMsg.FuncSetXMLString(HeaderCol, InsDs, strerrmsg)
            Catch ex As Exception
                Throw
            End Try
        End Function

        '<<<<<<<<<<-----Function to Update the BackOffice Tabes----->>>>>>>>>>'
        Public Function FnUpdate() As String

            ' Updates a mapping for "MC". On the approval path it also inserts or refreshes the
            ' unauthorized entry; otherwise it updates the main tables with the history flag from
            ' FnIsHistory.
            Try
                Dim PBXOpr_HDR_Array(3) As String
                Dim StrExistHist As String
                Dim StrCrValue As String
                Dim StrPkColName As String = "OprtnID"
                Dim PkColvalue As String
                Dim strModifyAry() As String

                StrExistHist = FnIsHistory(UniqueId, StrScrId, StrMnuId)
                StrCrValue = ObjtDll.FnDSToXML(Detailds)
                PkColvalue = Detailds.Tables(0).Rows(0)(StrPkColName)

                '>> Condition for Authorized Norms
                PBXOpr_HDR_Array = objAuth.FnChkApprv(UniqueId, StrMnuId)
                If PBXOpr_HDR_Array(0) <> "0" Then
                    ' "0" means no pending entry exists for this id and branch, so a new one is
                    ' inserted; otherwise the existing one is overwritten with the new XML.
                    strModifyAry = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId)
                    If strModifyAry(0) = "0" Then
                        objAuth.FnInsertUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId, "", StrCtdBy, StrCtdDt, StrCrValue)
                    Else
                        objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId, "", StrCrValue, StrCtdBy, StrCtdDt)
                    End If
                    ' The approval path always passes history "N" and a final "Y" to the DAL
                    ' update, whatever FnIsHistory returned.
                    StrExistHist = "N"
                    ObjDal.FnUpdate(UniqueId, StrCrValue, StrScrId, StrExistHist, StrCtdBy, StrCtdDt, Operation, "Y")
                Else
                    ' The direct path passes the FnIsHistory result and a final "N".
                    ObjDal.FnUpdate(UniqueId, StrCrValue, StrScrId, StrExistHist, StrCtdBy, StrCtdDt, Operation, "N")
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        '<<<<<<--------Function to confirm the Draft ---------->>>>>>'
        Public Function FnDraftConfirm(ByVal strXml As String) As String
            ' Reuses FnInsert, so ErrorFlag is left as FnInsert set it for FnSetToDB to read
            ' afterwards.
            FnInsert(strXml)
            ' Removes the draft under the key read from TBLCONTROLDEF.HDU_PK_ID in FnSetToDB.
            objDrft.FnDeleteDraft(UniqueId, strPKID)
        End Function

        '<<<<<<<<<<--------Function to Insert the Draft---->>>>>>>>>>'
        Public Function FnInsertDraft() As String
            ' Saves the screen as a draft, keyed by menu, operation id and branch, holding the
            ' whole request dataset as XML.
            Dim strStatus(3) As String
            Dim StrPkColName As String = "OprtnID"
            Dim StrDraft As String = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Dim PkColvalue As String
            PkColvalue = Detailds.Tables(0).Rows(0)(StrPkColName)
            ' Any draft under this HDU_PK_ID is deleted first, so saving replaces the draft rather
            ' than adding a second one.
            objDrft.FnDeleteDraft(UniqueId, StrDraft)
            strStatus = objDrft.FnInsertDraft(UniqueId, StrMnuId, PkColvalue, StrBrId, "", ObjtDll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
        End Function

        '<<<<<<<<<<<<<------Function to Update the Draft--------->>>>>>>>>>>>'
        Public Function FnUpdateDraft() As String
            ' Delegates to FnInsertDraft, which already replaces any existing draft.
            FnInsertDraft()
        End Function

        Public Function FnDraftUpdate() As String
            ' Same delete-then-insert as FnUpdateDraft.
            FnInsertDraft()
        End Function

        ''' <summary>
        ''' Rejects a pending change: marks it rejected in the unauthorized store, writes the
        ''' submitted record through the DAL and then removes the pending entry.
        ''' </summary>
        Public Function FnReject() As String
            Dim strStatus(3) As String
            Dim PkColvalue As String
            Dim StrExistHist As String
            PkColvalue = Detailds.Tables(0).Rows(0)("OprtnID")
            StrExistHist = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ' The reject status is replaced by the DAL update status on the next line, so only the
            ' update's result picks P004 or E001.
            strStatus = objAuth.FnReject(UniqueId, StrMnuId, PkColvalue, StrBrId)
            strStatus = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Detailds), StrScrId, StrExistHist, StrCtdBy, StrCtdDt, Operation, "N")
            objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId)

            If strStatus(0) = "-1" Then
                StrMsgId = "P004"
            Else
                StrMsgId = "E001"
            End If
            ' The message text is read for "en-US", not for the user's StrLang.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
        End Function


        ''' <summary>
        ''' Approves a pending change and maps the approval status to a message. Status "1" copies
        ''' the pending record into the main tables, and "2" through "5" only choose a message.
        ''' </summary>
        Public Function FnApprove() As String
            Dim strStatus(3) As String
            Dim StrPkColName As String = "OprtnID"
            Dim PkColvalue As String
            Dim StrExistHist As String
            Try
                PkColvalue = Detailds.Tables(0).Rows(0)(StrPkColName)
                StrExistHist = FnIsHistory(UniqueId, StrScrId, StrMnuId)
                ' The status from FnApprove decides the path: "1" carries the pending record XML
                ' in slot 1 for this method to apply.
                strStatus = objAuth.FnApprove(UniqueId, StrMnuId, PkColvalue, StrBrId, StrCtdBy, StrCtdDt)
                'Select case the each status has been return from Approval method (unauth table)
                If strStatus(0) = "1" Then
                    'Responsible for Insert and update data from unauth to main table
                    Ds = ObjtDll.FnXMLToDS(strStatus(1), "")
                    ' The first column of the first row holds the stored record XML, so a second
                    ' parse is needed to reach the record itself.
                    Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)(0), "")
                    ' The approved record is written with the current operation tag, and the
                    ' pending entry is removed on the next line; the update's status picks P003 or
                    ' E014.
                    strStatus = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Ds), StrScrId, StrExistHist, StrCtdBy, StrCtdDt, Operation, "N")
                    objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, PkColvalue, StrBrId)
                    If strStatus(0) = "-1" Then
                        StrMsgId = "P003"
                    Else
                        StrMsgId = "E014"
                    End If

                ElseIf strStatus(0) = "2" Then
                    ' Status "2" is reported as success with P003, and slot 0 is rewritten to
                    ' "-1".
                    StrMsgId = "P003"
                    strStatus(0) = "-1"

                ElseIf strStatus(0) = "3" Then
                    ' Statuses "3" and "5" both map to P007.
                    StrMsgId = "P007"

                ElseIf strStatus(0) = "4" Then
                    'Opr.Id Already Deleted
                    StrMsgId = "P008"

                ElseIf strStatus(0) = "5" Then
                    StrMsgId = "P007"
                End If

                ' For a status outside "1" to "5", StrMsgId keeps whatever the field already held.
                ' As in FnReject, the text is read for "en-US".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds a string column named ItmName to the first table and copies ItmVal into every row.
        ''' Because Columns.Add throws DuplicateNameException when the column already exists, each
        ''' name can be added only once per dataset.
        ''' </summary>
        Private Function FnAssignToDS(ByRef Ds As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                Ds.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                Dim intCnt As Integer
                For intCnt = 0 To Ds.Tables(0).Rows.Count - 1
                    ' An empty ItmVal leaves the new column DBNull in every row instead of storing
                    ' an empty string.
                    If ItmVal <> "" Then
                        Ds.Tables(0).Rows(intCnt)(ItmName) = ItmVal.ToString()
                    End If
                Next
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
