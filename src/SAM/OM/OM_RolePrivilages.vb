' Server-side handling for the role privilege screen, which links a user role to a menu and its
' allowed operations. Each public entry point parses an XML request into header entries
' (HeaderCol) and a detail dataset, reads values such as menu, user, branch and operation tag, and
' opens a database connection under a key built from those values. FnFetchFrmDB loads a record for
' display, FnInitPage prepares a blank entry, FnSetToDB saves, and FnDeleteFrmDB deletes.
' FnSetToDB hands off to private-style handlers that read the class fields it has just filled and
' begin a transaction; FnSetToDB then commits or rolls it back. Changes may go through a pending
' approval queue (objAuth) or a draft store (objDrft), and results come back as string arrays with
' a status in element 0, where "-1" means success and "0" failure, and response XML in element 1.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.SAM
Imports WELNONO.SAM.Common
Imports WELNONO.SAM.DAL
Imports WELNONO.SAM.BL
Imports WELNONOFRW
Namespace SAM.OM
Partial Public Class OM_RolePrivilages
    ''' <summary>
    ''' Business-layer validator. FnFetchFrmDB copies the screen schema and caption onto it before
    ''' each validation call.
    ''' </summary>
    Dim Objbl As New clsBL_RolePrivilages
    ''' <summary>
    ''' Parses request XML into HeaderCol and a detail dataset, and builds response XML from them
    ''' with any appended messages.
    ''' </summary>
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objGarranixConfig As New FRW.CBS_Config.CBS_Config
    Dim objAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjDAL As New ClsDAL_RolePrivilages
    Dim ObjDALComm As New ClsCommon
    ''' <summary>
    ''' Header entries of the most recent request. Values are read with FnRtnEntColValue, some are
    ''' overwritten with FnChngEntColValues, and the collection is sent back in every response.
    ''' </summary>
    Dim HeaderCol() As Collection
    ''' <summary>
    ''' Detail dataset of the most recent request. Every handler reads row 0 of table 0 for the key
    ''' columns, so FnSetToDB must fill it before any handler runs.
    ''' </summary>
    Dim DetailDs As New DataSet
    ''' <summary>
    ''' Scratch dataset reused by the draft fetch, FnApprove and FnDeleteFrmDB; it holds whatever
    ''' the last of these parsed.
    ''' </summary>
    Dim ds As New DataSet
    Dim objDrft As New FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Request text handed to the DAL calls. FnSetToDB replaces it with XML rebuilt after blanking
    ''' the tree column.
    ''' </summary>
    Dim XMLString As String
    Dim StrScrId As String
    Dim StrMnuId As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Dim StrLang As String
    Dim StrBrId As String
    Dim DetailXML As String
    Dim ConStr As String
    ''' <summary>
    ''' Connection key passed to every DAL and queue call, so they all share one connection and
    ''' transaction. It is screen id, user id and evDateTime joined: screen "S1", user "U1" and time
    ''' "T9" give "S1U1T9".
    ''' </summary>
    Dim UniqueId As String
    ''' <summary>
    ''' Four-slot result returned by FnSetToDB. Its element 0 stays "-1" unless the final rollback
    ''' sets it to "0".
    ''' </summary>
    Dim ReturnString(3) As String
    Dim strerrmsg As String
    Dim Operation As String
    ''' <summary>
    ''' Stays 0 until a handler sees a failing status, then becomes 1. FnSetToDB resets it to 0 at
    ''' the start of each save and reads it afterwards to choose commit or rollback.
    ''' </summary>
    Dim ErrorFlag As Integer
    ''' <summary>
    ''' Resource id of the message that FnReject and FnApprove append. It is a field, so it keeps
    ''' its last value between calls.
    ''' </summary>
    Dim StrMsgId As String
    Dim AllowOvrRide As String
    ''' <summary>
    ''' Names of the two key columns. Joined as role and menu with "|", role "R1" and menu "M5" give
    ''' "R1|M5", the key used for queue and draft entries.
    ''' </summary>
    ReadOnly KeyField1 As String = "UserRoleId"
    ReadOnly KeyField2 As String = "MnuId"
    ''' <summary>
    ''' Schema passed to FuncGetXMLString each time a request is parsed.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Of the three parent fields, only _ParentMnuId is read, in FnInsert, where a non-empty value
    ''' adds a queue lookup before the insert.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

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
    ''' The setter fills the backing field used when parsing requests. FnFetchFrmDB and
    ''' FnDeleteFrmDB forward the value to Objbl and ObjDAL.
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
    ''' <summary>
    ''' Loads a record for display, choosing the source by operation tag: "M" and "N" use live or
    ''' pending data, "U" uses a pending queue entry, "G" a draft, "H" history, and "V" a validated
    ''' view. The connection opened here is closed in Finally, even when an exception is rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal StrXML As String) As String()
        Dim ds1 As DataSet
        Dim ds5 As DataSet
        ' This local shadows the class field of the same name. A bare ReturnString in this method
        ' means the local.
        Dim ReturnString(2) As String
        Dim UnAuthString(3) As String
        Dim StatusStr() As String
        Dim UserRoleId As String, MnuId As String, DateTime As String

        Try
            XMLString = StrXML
            objXMLMsg.FuncGetXMLString(StrXML, HeaderCol, DetailDs, strerrmsg, _ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            UniqueId = StrScrId & StrCtdBy & DateTime
            ConStr = objGarranixConfig.GetCnStr
            ' Opens the connection under UniqueId. Every lookup below passes the same key to reuse
            ' it.
            ObjDB.FuncCreateConnection(UniqueId, ConStr)

            Me.ReturnString(0) = "-1"
            ' Modify and new both run record validation first. An answer of "0" from the validator
            ' means the request was refused.
            If Operation = "M" Or Operation = "N" Then
                Objbl.ScrXmlSchema = ScrXmlSchema
                Objbl.ScrXmlCaption = ScrXmlCaption
                UnAuthString = Objbl.FnRecordValidation(UniqueId, StrXML)
                ' On refusal the validator's message (element 1) is returned with the detail
                ' unchanged, and element 0 is "0".
                If UnAuthString(0) = "0" Then
                    ReturnString(0) = "0"
                    strerrmsg = UnAuthString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                Else
                    Dim CmdStrgQry As String
                    Dim MnDataStrg() As String

                    ' The code treats "0" from FnChkApprv as changes going straight to the live
                    ' tables. Any other value routes them through the pending queue, so a pending
                    ' copy may need to be shown instead.
                    MnDataStrg = objAuth.FnChkApprv(UniqueId, StrMnuId)
                    UserRoleId = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
                    MnuId = CType(DetailDs.Tables(0).Rows(0)(KeyField2), String)
                    ' Fills display-only columns, the tree data and the menu name, which are not
                    ' part of the key.
                    DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = ObjDALComm.FnGetXMlTreeData(UniqueId)
                    DetailDs.Tables(0).Rows(0).Item("MnuName") = ObjDALComm.GetMnuName(UniqueId, MnuId)

                    ' No queue is involved, so the applicable and available operation lists come
                    ' from live role-menu data.
                    If Trim(MnDataStrg(0)) = "0" Then
                        DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = ObjDALComm.FuncOtherRoleMenuOperations(UniqueId, MnuId, UserRoleId)
                        DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = ObjDALComm.FuncRoleMenuOperations(UniqueId, MnuId, UserRoleId)
                        CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
                        CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
                    Else
                        CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
                        CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
                        ' Queue case: looks for a pending entry under the "role|menu" key and
                        ' overwrites the local result array with the answer.
                        ReturnString = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId)
                        ' "0" here means no pending entry exists. The lists are filled from live
                        ' data, and the key columns and branch are written back into the row.
                        If ReturnString(0) = "0" Then
                            DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = ObjDALComm.FuncOtherRoleMenuOperations(UniqueId, MnuId, UserRoleId)
                            DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = ObjDALComm.FuncRoleMenuOperations(UniqueId, MnuId, UserRoleId)
                            DetailDs.Tables(0).Rows(0).Item(KeyField1) = UserRoleId
                            DetailDs.Tables(0).Rows(0).Item(KeyField2) = MnuId
                            DetailDs.Tables(0).Rows(0).Item("BrId") = StrBrId
                        Else
                            ' A pending entry exists. Element 1 holds XML whose first row has an
                            ' XmlStr column containing the pending record's own dataset XML, so
                            ' two parses unwrap it, and that record replaces the detail shown.
                            ds = objTDll.FnXMLToDS(ReturnString(1), "")
                            ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                            DetailDs = ds
                            DetailDs.Tables(0).Rows(0).Item("BrId") = StrBrId
                        End If
                        ' Only the modify fetch loads the modification status. New does not.
                        If Operation = "M" Then

                            ' A status of "-1" carries XML with SendToEdit, LstModBy and LstModDt,
                            ' which are copied into header entries for the screen.
                            StatusStr = ObjDAL.FuncGetRoleStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                            If StatusStr(0) = "-1" Then
                                ds1 = New DataSet
                                ds1 = objTDll.FnXMLToDS(StatusStr(1), "")
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", CType(ds1.Tables(0).Rows(0).Item("SendToEdit"), String))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", CType(ds1.Tables(0).Rows(0).Item("LstModBy"), String))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", CType(ds1.Tables(0).Rows(0).Item("LstModDt"), String))
                                ds1 = Nothing
                            End If
                        End If
                    End If
                    ' Passes the "role|menu" key and the operation so record status is written
                    ' into HeaderCol before the response is built.
                    ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, CmdStrgQry, HeaderCol, Operation, StrBrId, "N", "N")
                    ' Reset to "-1" because the queue lookup may have left "0", which here only
                    ' meant that no pending entry was found.
                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                End If
            ElseIf Operation = "U" Then
                ' Unauthorised view: HDU_PK_ID in the request identifies a pending queue entry,
                ' which FnGETUnAuth loads. Its XmlStr column is unwrapped as in the modify path,
                ' and element 0 is whatever FnGETUnAuth returned.
                Dim ohistory As String
                ohistory = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                ReturnString = objAuth.FnGETUnAuth(UniqueId, ohistory)
                ds = objTDll.FnXMLToDS(ReturnString(1), "")
                DetailDs = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, ohistory, HeaderCol, Operation, StrBrId, "N", "N") 'to return record status

                StatusStr = ObjDAL.FuncGetRoleStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                If StatusStr(0) = "-1" Then
                    ds1 = New DataSet
                    ds1 = objTDll.FnXMLToDS(StatusStr(1), "")
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", CType(ds1.Tables(0).Rows(0).Item("SendToEdit"), String))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", CType(ds1.Tables(0).Rows(0).Item("LstModBy"), String))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", CType(ds1.Tables(0).Rows(0).Item("LstModDt"), String))
                    ds1 = Nothing
                End If

                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)

            ElseIf Operation = "G" Then
                ' Draft load: HDU_PK_ID identifies the draft, whose XmlStr column is unwrapped the
                ' same way.
                Dim rs As String
                rs = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                ReturnString = CType(objDrft.FnGetDraft(UniqueId, rs), String())
                ds = objTDll.FnXMLToDS(ReturnString(1), "")
                ds = objTDll.FnXMLToDS(CType(ds.Tables(0).Rows(0)("XmlStr"), String), "")
                ' Writes the draft id back into the loaded row so a later save can find it.
                ' FnDraftConfirm and FnInsertDraft read HDU_PK_ID.
                ds.Tables(0).Rows(0)("HDU_PK_ID") = rs
                ' With no rows the V017 message is appended in the user's language and "0" is
                ' returned.
                If ds.Tables(0).Rows.Count > 0 Then
                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                Else
                    ReturnString(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "ERROR", objTDll.FNReadResource("V017", StrLang, "MSG"), "")
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                End If
            ElseIf Operation = "H" Then
                ' History view: the operation lists come from ObjDAL's functions keyed by the
                ' history id and menu, not from the live role-menu lookups the other paths use.
                Dim ohistory As String
                ohistory = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                UserRoleId = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
                MnuId = CType(DetailDs.Tables(0).Rows(0)(KeyField2), String)
                DetailDs.Tables(0).Rows(0).Item("MnuName") = ObjDALComm.GetMnuName(UniqueId, MnuId)
                DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = ObjDAL.FuncOtherRoleMenuOperations(UniqueId, ohistory, MnuId)
                DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = ObjDAL.FuncRoleMenuOperations(UniqueId, ohistory, MnuId)
                DetailDs.Tables(0).Rows(0).Item(KeyField1) = UserRoleId
                DetailDs.Tables(0).Rows(0).Item(KeyField2) = MnuId
                ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, ohistory, HeaderCol, Operation, StrBrId, "N", "N")

                StatusStr = ObjDAL.FuncGetRoleStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                If StatusStr(0) = "-1" Then
                    ds1 = New DataSet
                    ds1 = objTDll.FnXMLToDS(StatusStr(1), "")
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", CType(ds1.Tables(0).Rows(0).Item("SendToEdit"), String))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", CType(ds1.Tables(0).Rows(0).Item("LstModBy"), String))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", CType(ds1.Tables(0).Rows(0).Item("LstModDt"), String))
                    ds1 = Nothing
                End If

                ReturnString(0) = "-1"
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
            ElseIf Operation = "V" Then
                ' View: runs FnViewRecordValidation, then fills the same columns as the modify
                ' path without consulting the pending queue.
                Dim ohistory As String
                ohistory = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                Objbl.ScrXmlSchema = ScrXmlSchema
                Objbl.ScrXmlCaption = ScrXmlCaption
                UnAuthString = Objbl.FnViewRecordValidation(UniqueId, StrXML)
                If UnAuthString(0) = "0" Then
                    ReturnString(0) = "0"
                    strerrmsg = UnAuthString(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                Else
                    UserRoleId = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
                    MnuId = CType(DetailDs.Tables(0).Rows(0)(KeyField2), String)
                    DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = ObjDALComm.FnGetXMlTreeData(UniqueId)
                    DetailDs.Tables(0).Rows(0).Item("MnuName") = ObjDALComm.GetMnuName(UniqueId, MnuId)
                    DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = ObjDALComm.FuncOtherRoleMenuOperations(UniqueId, MnuId, UserRoleId)
                    DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = ObjDALComm.FuncRoleMenuOperations(UniqueId, MnuId, UserRoleId)
                    ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, ohistory, HeaderCol, Operation, StrBrId, "N", "N")

                    StatusStr = ObjDAL.FuncGetRoleStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                    If StatusStr(0) = "-1" Then
                        ds5 = New DataSet
                        ds5 = objTDll.FnXMLToDS(StatusStr(1), "")
                        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", CType(ds5.Tables(0).Rows(0).Item("SendToEdit"), String))
                        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", CType(ds5.Tables(0).Rows(0).Item("LstModBy"), String))
                        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", CType(ds5.Tables(0).Rows(0).Item("LstModDt"), String))
                        ds5 = Nothing
                    End If

                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                End If

            End If
            Return ReturnString
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and after a rethrow alike, so the connection opened under UniqueId
            ' never stays open past this call.
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function


    ''' <summary>
    ''' Prepares a blank entry screen: it parses the request, stamps the branch, opens a connection
    ''' only to load the tree data, and returns "-1" with the response XML. Its local DetailDs and
    ''' ReturnString shadow the fields, so the class detail is left alone, while HeaderCol, UniqueId
    ''' and the other string fields are overwritten.
    ''' </summary>
    Public Function FnInitPage(ByVal StrXML As String) As String()
        Try

            Dim DetailDs As New DataSet
            Dim DateTime As String
            Dim ReturnString(2) As String

            XMLString = StrXML
            ' Gives the dataset a name before the parser fills it.
            DetailDs.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(StrXML, HeaderCol, DetailDs, strerrmsg, _ScrXmlSchema)

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            ' Needs at least one row in table 0 of the parsed request, or this assignment throws.
            DetailDs.Tables(0).Rows(0).Item("BrId") = StrBrId
            UniqueId = StrScrId & StrCtdBy & DateTime
            ConStr = objGarranixConfig.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)

            DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = ObjDALComm.FnGetXMlTreeData(UniqueId)

            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
            ReturnString(0) = "-1"
            Return ReturnString
        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

    ''' <summary>
    ''' Saves a record according to the operation tag: "NC" confirms a new record, "MC" confirms a
    ''' modify, "GC" confirms a draft, "NF" and "GF" store a draft, "R" rejects and "A" approves.
    ''' Every handler relies on the fields filled here (DetailDs, HeaderCol, XMLString, UniqueId,
    ''' Operation and the ids), so they are only meaningful when called through this method.
    ''' </summary>
    Public Function FnSetToDB(ByVal StrXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DateTime As String
            ' Reset on each call because the instance may be reused and handlers only ever set the
            ' flag to 1.
            ErrorFlag = 0
            ' Converting the Boolean gives "True" or "False".
            AllowOvrRide = CType(AllowOverride, String)
            objXMLMsg.FuncGetXMLString(StrXML, HeaderCol, DetailDs, strerrmsg, _ScrXmlSchema)

            ' Blanks the tree column before XMLString is rebuilt, so the text passed to the DAL
            ' calls does not carry the tree data.
            DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = " "
            XMLString = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' Built the same way as in FnFetchFrmDB: screen, user and time joined.
            UniqueId = StrScrId & StrCtdBy & DateTime
            ConStr = objGarranixConfig.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)

            ' Writes the class field that this method returns. It starts as success.
            ReturnString(0) = "-1"

            ' New and draft confirm report P006 on success, modify reports P001, and all three
            ' report E001 on failure, in the user's language.
            If Operation = "NC" Then
                FnInsert()
                If ErrorFlag = 0 Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"), "")
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", objTDll.FNReadResource("E001", StrLang, "MSG"), "")
                End If

            ElseIf Operation = "MC" Then
                FnUpdate()
                If ErrorFlag = 0 Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", StrLang, "MSG"), "")
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", objTDll.FNReadResource("E001", StrLang, "MSG"), "")
                End If

            ElseIf Operation = "GC" Then
                FnDraftConfirm()
                If ErrorFlag = 0 Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"), "")
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", objTDll.FNReadResource("E001", StrLang, "MSG"), "")
                End If

            ElseIf Operation = "NF" Then
                FnInsertDraft()
                ' Draft saves always append P005 read in "en-US", whatever ErrorFlag ends up as.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"), "")

            ElseIf Operation = "GF" Then
                FnUpdateDraft()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"), "")

            ElseIf Operation = "R" Then
                ' Reject and approve append their own messages inside the handler.
                FnReject()
            ElseIf Operation = "A" Then
                FnApprove()
            End If

            ' Each handler begins its own transaction and only sets ErrorFlag on failure, often
            ' leaving early with the transaction still open. This single commit or rollback is
            ' what ends it, and a rollback answers "0".
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
                ReturnString(0) = "0"
            End If

            ' The response is built from the class fields, so it reflects any detail or message
            ' changes the handler made.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
            Return ReturnString

        Catch ex As Exception
            ' An exception in any handler rolls back the open transaction before it is rethrown.
            ' The connection is still closed in Finally.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function
    ''' <summary>
    ''' Returns the list items for Purpose as XML, converted from the dataset by FnDSToXML. The
    ''' XMLString argument is not read.
    ''' </summary>
    Public Function FnRtnListItem(ByVal Purpose As String, ByVal XMLString As String) As String
        Dim dsListItem As New DataSet
        Dim ConStr As String
        Try
            Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
            Dim ObjManip As New FRW.TTDeveloper.StrManip
            dsListItem = New DataSet
            ObjWELNONO.FuncInitComp()
            ' Uses its own clsWELNONO and FuncInitComp rather than the per-request connection
            ' that the other methods open.
            dsListItem = ObjWELNONO.FnRtnListItem(ConStr, Purpose, Nothing, Nothing)
            Return ObjManip.FnDSToXML(dsListItem)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Handles "NC". It inserts the live privileges through FunInsertPrivilages and, when the menu
    ''' needs approval, also stores a serialised copy of the detail in the pending queue under the
    ''' "role|menu" key. Nothing is assigned to the return value, so callers judge the outcome by
    ''' ErrorFlag.
    ''' </summary>
    Public Function FnInsert() As String
        Dim ReturnString(3) As String

        Dim StatusStr(2) As String
        Dim ohistory As String
        Dim DSXml As String
        Dim CmdStrgQry As String
        Dim StrStatus As String

        Try

            ' The value from FnIsHistory is passed to FunInsertPrivilages unchanged.
            ohistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ' Serialises the full detail row, which is the copy stored in the queue.
            DSXml = objTDll.FnDSToXML(DetailDs)
            CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
            CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ObjDB.FuncBeginTransaction(UniqueId, 4096)
            ReturnString = ObjDAL.FunInsertPrivilages(UniqueId, XMLString, StrScrId, ohistory, StrCtdBy, StrCtdDt, Operation)
            ' "0" from the live insert stops the handler at once with ErrorFlag set, so no queue
            ' entry is written.
            If ReturnString(0) = "0" Then
                ErrorFlag = 1
                Exit Function
            Else
                ' Reuses the approval check. A value other than "0" means the change must also be
                ' queued.
                ReturnString = objAuth.FnChkApprv(UniqueId, StrMnuId)
                If ReturnString(0) <> "0" Then
                    ' When a parent menu is set, the queue is queried for this key before the
                    ' insert. Both branches then call FnInsertUnAuth with the same arguments.
                    If _ParentMnuId <> "" Then
                        StatusStr = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId)
                        If StatusStr(0) = "0" Then
                            StatusStr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId, "", StrCtdBy, StrCtdDt, DSXml)
                            ' FnInsertUnAuth reports success as "-1". Any other value counts as
                            ' failure.
                            If StatusStr(0) <> "-1" Then
                                StrStatus = "0"
                                ErrorFlag = 1
                                Exit Function
                            End If
                        Else
                            StatusStr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId, "", StrCtdBy, StrCtdDt, DSXml)
                            If StatusStr(0) <> "-1" Then
                                StrStatus = "0"
                                ErrorFlag = 1
                                Exit Function
                            End If
                        End If
                    Else
                        StatusStr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId, "", StrCtdBy, StrCtdDt, DSXml)
                        If StatusStr(0) <> "-1" Then
                            StrStatus = "0"
                            ErrorFlag = 1
                            Exit Function
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles "MC". With approval required, it writes the change to the pending queue, inserting
    ''' when no entry exists and updating when one does, and then calls FunUpdatePrivilages with the
    ''' history flag "N" and operation "M". Without approval it updates the live rows directly.
    ''' </summary>
    Public Function FnUpdate() As String
        Dim ReturnString(3) As String
        Dim StatusStr(2) As String
        Dim ohistory As String
        Dim DSXml As String
        Dim CmdStrgQry As String
        Try

            ohistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ' GetXml is used here, where FnInsert uses FnDSToXML.
            DSXml = DetailDs.GetXml()
            CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
            CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ObjDB.FuncBeginTransaction(UniqueId, 4096)

            ReturnString = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If ReturnString(0) <> "0" Then
                StatusStr = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId)
                If StatusStr(0) = "0" Then
                    StatusStr = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId, "", StrCtdBy, StrCtdDt, DSXml)
                    ' Compares a string with the number 0, so Visual Basic converts "0" or "-1" to
                    ' a number. A non-numeric status would throw instead.
                    If StatusStr(0) = 0 Then
                        ErrorFlag = 1
                    End If
                Else
                    StatusStr = objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId, "", DSXml, StrCtdBy, StrCtdDt)
                    If StatusStr(0) = 0 Then
                        ErrorFlag = 1
                    End If
                End If
                ' These are the class fields, so the operation stays "M" on the instance after
                ' this call.
                ohistory = "N"
                Operation = "M"
                StatusStr = ObjDAL.FunUpdatePrivilages(UniqueId, XMLString, StrMnuId, ohistory, StrCtdBy, StrCtdDt, Operation)
                If StatusStr(0) = 0 Then
                    ErrorFlag = 1
                End If
            Else
                ' Direct update with the history flag from FnIsHistory and the operation read from
                ' the request.
                StatusStr = ObjDAL.FunUpdatePrivilages(UniqueId, XMLString, StrMnuId, ohistory, StrCtdBy, StrCtdDt, Operation)
                If StatusStr(0) = 0 Then
                    ErrorFlag = 1
                    ' Only this path leaves early. In the queue path every failure still lets the
                    ' remaining calls run.
                    Exit Function
                End If
            End If

        Catch ex As Exception
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Handles "GC": it inserts the record through FnInsert, then deletes the draft named by
    ''' HDU_PK_ID, both under the same UniqueId. The draft delete runs even when FnInsert has set
    ''' ErrorFlag.
    ''' </summary>
    Public Function FnDraftConfirm() As String
        Try
            Dim ReturnString(2) As String
            Dim rs As String

            ' Read before FnInsert runs so the draft id is in hand for the delete.
            rs = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
            FnInsert()
            ReturnString = objDrft.FnDeleteDraft(UniqueId, rs)
            If ReturnString(0) = 0 Then
                ErrorFlag = 1
                Exit Function
            End If
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Handles "NF" and "GF": it stores the whole serialised detail as a draft under the
    ''' "role|menu" key, for menu and branch, inside a transaction that FnSetToDB ends.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim ReturnString(3) As String
        Dim ohistory As String
        Dim CmdStrgQry As String
        Try
            ohistory = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
            CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
            CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ObjDB.FuncBeginTransaction(UniqueId, 4096)
            ReturnString = objDrft.FnInsertDraft(UniqueId, StrMnuId, CmdStrgQry, StrBrId, "", objTDll.FnDSToXML(DetailDs), StrCtdBy, StrCtdDt)
            If ReturnString(0) = 0 Then
                ErrorFlag = 1
                Exit Function
            End If
        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Handles "GF" by delegating to FnInsertDraft, so drafts are saved the same way in both cases.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        Try
            FnInsertDraft()
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Also delegates to FnInsertDraft.
    ''' </summary>
    Public Function FnDraftUpdate() As String
        Try
            FnInsertDraft()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Handles "R": it rejects the pending entry, updates the live rows through FunUpdatePrivilages
    ''' with the screen id and the current request text, and deletes the pending entry. All three
    ''' calls run even when an earlier one fails.
    ''' </summary>
    Public Function FnReject() As String
        Dim ReturnString(3) As String
        Dim StatusStr(2) As String
        Dim CmdStrgQry As String
        Dim ohistory As String
        Try
            CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
            CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ohistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ObjDB.FuncBeginTransaction(UniqueId, 4096)
            StatusStr = objAuth.FnReject(UniqueId, StrMnuId, CmdStrgQry, StrBrId)
            ' "0" from the reject marks failure. The numeric comparison converts the status
            ' string.
            If StatusStr(0) = 0 Then
                ErrorFlag = 1
            End If
            ' The message reports the outcome of the reject itself. Failures in the later update
            ' or queue delete set ErrorFlag and turn it into E001 below.
            If StatusStr(0) = "-1" Then
                StrMsgId = "P004"
            Else
                StrMsgId = "E001"
            End If
            ' Passes the screen id where FnUpdate passes the menu id, together with the operation
            ' tag "R".
            ReturnString = ObjDAL.FunUpdatePrivilages(UniqueId, XMLString, StrScrId, ohistory, StrCtdBy, StrCtdDt, Operation)
            If ReturnString(0) = 0 Then
                ErrorFlag = 1
            End If
            StatusStr = objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId)
            If StatusStr(0) = 0 Then
                ErrorFlag = 1
            End If
            If ErrorFlag = 1 Then
                StrMsgId = "E001"
            End If
            ' The message text is always read in "en-US".
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", objTDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles "A". FnApprove answers with a code: 1 applies the pending change, 2 gives P014, 3
    ''' gives P007, 4 gives V040, and 5 gives P008. Only 1 and 2 leave ErrorFlag at 0, so codes 3 to
    ''' 5 still append their message, but FnSetToDB rolls back and answers "0".
    ''' </summary>
    Public Function FnApprove() As String
        Dim ReturnString(3) As String
        Dim StatusStr(2) As String
        Dim CmdStrgQry As String
        Dim ohistory As String
        Try

            CmdStrgQry = CType(DetailDs.Tables(0).Rows(0)(KeyField1), String)
            CmdStrgQry = CmdStrgQry & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ohistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ObjDB.FuncBeginTransaction(UniqueId, 4096)
            StatusStr = objAuth.FnApprove(UniqueId, StrMnuId, CmdStrgQry, StrBrId, StrCtdBy, StrCtdDt)

            ' Numeric comparison of the status string: "2" passes both tests, while "3" fails the
            ' first and sets ErrorFlag.
            If StatusStr(0) <> 1 And StatusStr(0) <> 2 Then
                ErrorFlag = 1
            End If

            ' Code 1 applies the approved change: the live rows are updated from the pending
            ' record, then it is removed from the queue, all in one transaction.
            If StatusStr(0) = "1" Then
                ' The first column of row 0 holds the pending record's dataset XML. Two parses
                ' unwrap it, and the request XML is rebuilt from the current header and that
                ' record before the update.
                ds = objTDll.FnXMLToDS(StatusStr(1), "")
                ds = objTDll.FnXMLToDS(CType(ds.Tables(0).Rows(0)(0), String), "")
                StatusStr = ObjDAL.FunUpdatePrivilages(UniqueId, objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg), StrScrId, ohistory, StrCtdBy, StrCtdDt, Operation)
                If StatusStr(0) = 0 Then
                    ErrorFlag = 1
                End If
                StatusStr = objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, CmdStrgQry, StrBrId)
                If StatusStr(0) = 0 Then
                    ErrorFlag = 1
                End If
                ' The message chosen here depends on both the live update and the queue delete.
                If ErrorFlag = 0 Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If

            Else
                If StatusStr(0) = "2" Then
                    StrMsgId = "P014"
                    StatusStr(0) = "-1"
                ElseIf StatusStr(0) = "3" Then
                    StrMsgId = "P007"
                ElseIf StatusStr(0) = "4" Then
                    StrMsgId = "V040"
                ElseIf StatusStr(0) = "5" Then
                    StrMsgId = "P008"
                End If
            End If
            ' StrMsgId is a field, so for a code outside 1 to 5 it holds whatever an earlier call
            ' left in it.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", objTDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Replaces the inner markup of the first element named TagName and returns the whole document.
    ''' For example, "&lt;a&gt;&lt;b&gt;1&lt;/b&gt;&lt;/a&gt;" with "b" and "2" gives
    ''' "&lt;a&gt;&lt;b&gt;2&lt;/b&gt;&lt;/a&gt;". The value is parsed as markup, so it must be a
    ''' well-formed fragment, and a missing tag leaves XmlElem as Nothing, which throws on
    ''' assignment.
    ''' </summary>
    Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
        Try
            Dim XmlDoc As New XmlDocument()
            ' With no resolver, external entities and DTDs are not fetched while loading.
            XmlDoc.XmlResolver = Nothing
            XmlDoc.LoadXml(XMLStr)
            Dim XmlElem As XmlElement = XmlDoc.GetElementsByTagName(TagName).Item(0)
            XmlElem.InnerXml = value
            Return XmlDoc.InnerXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the first element named TagName. For example,
    ''' "&lt;r&gt;&lt;x&gt;5&lt;/x&gt;&lt;/r&gt;" with "x" gives "5".
    ''' </summary>
    Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim XmlDoc As New XmlDocument()
            XmlDoc.XmlResolver = Nothing
            XmlDoc.LoadXml(Str)
            Dim XmlElem As XmlNodeList = XmlDoc.GetElementsByTagName(TagName)
            ' Returns the raw inner markup of the first matching element, so entities such as
            ' "&amp;" stay escaped. A missing tag gives "".
            If XmlElem.Count > 0 Then Return CType(XmlElem(0).InnerXml, String) Else Return ""
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes a role-menu record. It first removes pending queue entries for the "role|menu" key
    ''' through FnDelUnAuthRecs and, when that answers "-1", deletes the live record through
    ''' ObjDAL.FnDelete, appending P002 on success or E001 on failure. The locals shadow the class
    ''' fields of the same names, but the request is parsed into the shared ds field.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Dim HeaderCol() As Collection
        Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon()
        Dim ObjViewBO As New DAL_WELNONO.clsWELNONO
        Dim DSTrans As New DataSet
        Dim Status As Boolean = False
        Dim IDKey As String, Operation As String
        Dim StrBrId As String, StrMnuId As String, StrCtdBy As String, StrCtdDt As String
        Dim UniqueId As String, ConStr As String
        Dim objUnth As New FRW.TTUnAuthorized.TTUnAuthorized
        Try
            Dim ReturnString(2) As String
            ' Parses into the class field ds, so the parsed detail stays on the instance after the
            ' call.
            objXMLMsg.FuncGetXMLString(strXml, HeaderCol, ds, strerrmsg, _ScrXmlSchema)

            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ConStr = objGarranixConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            Dim DateTime As String
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            ' This key joins the menu id, user and time, where the fetch and save methods join the
            ' screen id, user and time.
            UniqueId = StrMnuId & StrCtdBy & DateTime

            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            IDKey = CType(ds.Tables(0).Rows(0).Item(KeyField1), String)
            IDKey = IDKey & "|" & ds.Tables(0).Rows(0).Item(KeyField2)

            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, 4096)

            ' The schema is set on the DAL before FnDelete runs.
            ObjDAL.ScrXmlSchema = ScrXmlSchema
            ReturnString = objUnth.FnDelUnAuthRecs(UniqueId, StrMnuId, IDKey, StrBrId)
            If ReturnString(0) = "0" Then
                Status = True
            End If
            If ReturnString(0) = "-1" Then
                ReturnString = ObjDAL.FnDelete(UniqueId, CType(ds.Tables(0).Rows(0).Item(KeyField1), String), CType(ds.Tables(0).Rows(0).Item(KeyField2), String))
                If ReturnString(0) = "0" Then
                    Status = True
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Process", objTDll.FNReadResource("E001", StrLang, "MSG"), "")
                Else
                    ReturnString(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", StrLang, "MSG"), "")
                End If
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
            Else
                ' A "0" from the queue delete skips the live delete, and that call's element 1
                ' becomes the message returned.
                ReturnString(0) = "0"
                strerrmsg = ReturnString(1)
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
            End If

            ' Status is True when any delete step returned "0". In that case the whole
            ' transaction, including the queue delete, is rolled back and "0" is answered.
            If Status = True Then
                ObjDB.FuncRollbackTransaction(UniqueId)
            Else
                ObjDB.FuncCommitTransaction(UniqueId)
            End If
            Return ReturnString
        Catch ex As Exception
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing for every input. None of the arguments is read.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String) As Object
        Dim ret As Object
        Return ret
    End Function

End Class
End Namespace
