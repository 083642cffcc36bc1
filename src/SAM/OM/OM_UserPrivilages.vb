Imports System.Data.OleDb
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW
Imports System.Xml
Imports System.Data.SqlClient

Namespace SAM.OM
Partial Public Class OM_UserPrivilages

#Region " Component "

    ''' <summary>
    ''' The objects and string fields in this region are shared across the methods of this class.
    ''' FnSetToDB, FnFetchFrmDB and FnInitPage fill the string fields from the request header, and
    ''' the insert, update, draft, reject and approve helpers read them back, so those helpers only
    ''' work after FnSetToDB has run in the same instance.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objGarranixConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim ObjBL As New BL.clsBL_UserRightsAssign
    Dim ObjDAL As New DAL.ClsDAL_UserPrivilages
    Dim ObjDALComm As New DAL.ClsCommon
    ''' <summary>
    ''' HeaderCol holds the parsed message header and DetailDs the parsed detail rows;
    ''' FuncGetXMLString fills both and FuncSetXMLString writes them back into the reply, so header
    ''' values changed during a fetch, such as evModifiedBy, reach the caller.
    ''' </summary>
    Dim HeaderCol() As Collection
    Dim DetailDs As New DataSet
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim ds As New DataSet
    Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>
    ''' XMLString keeps a copy of the request; in FnSetToDB it is rebuilt after the tree column is
    ''' blanked, and it is the payload that FnInsert, FnUpdate and FnReject hand to
    ''' FunInsertPrivilages and FunUpdatePrivilages.
    ''' </summary>
    Dim XMLString As String, StrScrId As String, StrMnuId, StrCtdBy As String, StrCtdDt As String, StrLang, StrBrId As String, DetailXML As String
    ''' <summary>
    ''' UniqueId names the connection and transaction inside ObjDB, so each begin, commit, rollback
    ''' and close call for one request must use the same value. Any failing helper step sets
    ''' ErrorFlag to 1, and that value decides commit or rollback in FnSetToDB. ReturnString is the
    ''' array FnSetToDB returns; the helpers declare local arrays of the same name, which leave this
    ''' one untouched.
    ''' </summary>
    Dim ConStr, UniqueId As String, ReturnString(3) As String, strerrmsg As String, Operation As String, ErrorFlag As Integer, StrMsgId As String
    ''' <summary>
    ''' Receives the Boolean argument of FnSetToDB in its string form, "True" or "False".
    ''' </summary>
    Dim AllowOvrRide As String

    ''' <summary>
    ''' Both key columns are read from the first detail row and joined as UserId &amp; "|" &amp;
    ''' MnuId to form the record key sent to the unauthorised and draft stores; for example, user
    ''' "U7" on menu "M12" gives "U7|M12".
    ''' </summary>
    Private ReadOnly KeyField1 As String = "UserId"
    Private ReadOnly KeyField2 As String = "MnuId"

    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String

#End Region ' Component
#Region " Properties "

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnInsert reads the backing field: when it is non-empty, FnInsert looks up a pending
    ''' unauthorised record before storing the new one.
    ''' </summary>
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
    ''' Passed to each FuncGetXMLString call and copied into ObjBL and ObjDAL before they are used,
    ''' so the caller sets it before calling any entry method.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Copied into ObjBL together with the schema before the record validations in FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

#End Region ' Properties
#Region " UDT "
#End Region ' UDT
#Region " Custom function "
#End Region ' Custom function
#Region " Functions -- (VB UI Event interface) "

    Public Function FnCallFrmUIEvent(ByVal XMLString As String, ByVal CtrlName As String, ByVal EventName As String) As String()

    End Function


#End Region
#Region " Functions -- (Delete from DB)"

    ''' <summary>
    ''' Deletes one privilege record inside one read-committed transaction. The pending unauthorised
    ''' entries for the key are removed first, and only when that step reports "-1" is the live
    ''' record deleted. The transaction is committed when ErrorFlag stays 0 and rolled back
    ''' otherwise.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()

        ' These local instances shadow the class fields of the same name, so the connection opened
        ' here lives in its own DAComCon object.
        Dim objDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim DsUserData As New DataSet
        Dim objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ' Declared outside the Try block so that the Catch and Finally blocks can roll back and
        ' close the connection it names.
        Dim UniqueId As String
        Try
            Dim ReturnString(2) As String
            Dim UserId, MnuId, BrId, LogDt As String
            Dim Operation, ConStr, StrMnuId, DetailXML As String
            Dim XMLString As String
            Dim HeaderCol() As Collection
            ErrorFlag = 0
            Call objXMLMsg.FuncGetXMLString(strXml, HeaderCol, ds, strerrmsg, ScrXmlSchema)
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            ConStr = objGarranixConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            UserId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            LogDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            BrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            ' Unlike the other entry points, the connection key here is menu id, user id and log
            ' date joined together; for example, "M12", "U7" and "L1" give "M12U7L1".
            UniqueId = StrMnuId & UserId & LogDt

            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' Only the first detail row is read, so one record is deleted per call. An empty table
            ' makes this indexing throw, and the Finally block still closes the connection.
            DetailXML = ds.Tables(0).Rows(0)(KeyField1)
            DetailXML = DetailXML & "|" & ds.Tables(0).Rows(0)(KeyField2)

            objDB.FuncCreateConnection(UniqueId, ConStr)
            objDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)

            ObjDAL.ScrXmlSchema = ScrXmlSchema
            ' The returned array replaces the local one. Slot 0 holds the status, and slot 1 holds
            ' the text that the else branch sends back as the message.
            ReturnString = objAuth.FnDelUnAuthRecs(UniqueId, StrMnuId, DetailXML, BrId)

            ' A status equal to zero marks the call as failed, so the transaction is rolled back
            ' below.
            If ReturnString(0) = 0 Then ErrorFlag = 1
            If ReturnString(0) = "-1" Then
                ' The live record is deleted using the two key values directly, not the joined key
                ' string.
                Call ObjDAL.FnDelete(UniqueId, ds.Tables(0).Rows(0)(KeyField1), ds.Tables(0).Rows(0)(KeyField2))
                ReturnString(0) = "-1"
                ' Message P002 is read in the user's browser language and appended to any messages
                ' already collected.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", StrLang, "MSG"))
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
            Else
                If ReturnString(0) = 0 Then ErrorFlag = 1
                ReturnString(0) = "0"
                ' The text returned by FnDelUnAuthRecs becomes the message sent back with status
                ' "0".
                strerrmsg = ReturnString(1)
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
            End If

            If ErrorFlag = 0 Then
                objDB.FuncCommitTransaction(UniqueId)
            Else
                objDB.FuncRollbackTransaction(UniqueId)
            End If
            Return ReturnString
        Catch ex As Exception
            ' Any exception rolls back before rethrowing, so a partial delete is not committed;
            ' the Finally block then closes the connection.
            objDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

#End Region ' Functions -- (Delete from DB)
#Region " Functions -- (Fetch from DB)"

    ''' <summary>
    ''' Loads one record for display, branching on evOprtnTag. "M" and "N" validate the request,
    ''' then read either live or pending data. "U" reads a pending unauthorised copy, "G" reads a
    ''' draft, "H" reads the operation lists by HDU_PK_ID, and "V" runs the view validation. Only a
    ''' connection is opened here, with no transaction, and it is closed in Finally. Slot 0 of the
    ''' result carries the status and slot 1 the reply XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal StrXML As String) As String()

        Try
            Dim DetailXML As String
            Dim ValidationData() As String
            Dim ReturnString(2) As String, ReturnStringAuth(3) As String

            XMLString = StrXML
            Call objXMLMsg.FuncGetXMLString(StrXML, HeaderCol, DetailDs, strerrmsg, ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")

            Dim DateTime As String
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' The connection key joins screen id, user id and evDateTime; for example, "S3", "U7"
            ' and "D1" give "S3U7D1". FnInitPage and FnSetToDB build the key the same way.
            UniqueId = StrScrId & StrCtdBy & DateTime
            ConStr = objGarranixConfig.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' This sets the class field, not the local ReturnString that this method returns.
            Me.ReturnString(0) = "-1"

            If Operation = "M" Or Operation = "N" Then
                ObjBL.ScrXmlSchema = ScrXmlSchema
                ObjBL.ScrXmlCaption = ScrXmlCaption
                ' The validator receives the whole request string. A status of "0" in slot 0 means
                ' the record failed validation, and slot 1 then holds the messages returned to the
                ' caller.
                ValidationData = ObjBL.FnRecordValidation(UniqueId, StrXML)
                If ValidationData(0) = "0" Then
                    ReturnString(0) = "0"
                    strerrmsg = ValidationData(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                Else
                    '# Function to check whether unauthorised features is reqd for this screen
                    ReturnStringAuth = objAuth.FnChkApprv(UniqueId, StrMnuId)
                    Dim UserId As String = DetailDs.Tables(0).Rows(0)(KeyField1)
                    Dim MnuId As String = DetailDs.Tables(0).Rows(0)(KeyField2)
                    ' The menu name and the full tree data are written into the first row before
                    ' the data source is chosen below.
                    DetailDs.Tables(0).Rows(0).Item("MnuName") = objDALComm.GetMnuName(UniqueId, MnuId)
                    DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = ObjDAL.GetXMlData(UniqueId)
                    ' A status of "0" from FnChkApprv takes the direct path, where both operation
                    ' lists come from objDALComm for this user and menu. Any other value leads to
                    ' the pending-record lookup in the else branch.
                    If Trim(ReturnStringAuth(0)) = "0" Then
                        DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = objDALComm.FuncOtherUserMenuOperations(UniqueId, MnuId, UserId)
                        DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = objDALComm.FuncUserMenuOperations(UniqueId, MnuId, UserId)

                        DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
                        DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)

                    Else
                        DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
                        DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
                        ' Looks up a pending unauthorised copy for the joined key. A status of "0"
                        ' leads to the direct operation lists, after which the key and branch
                        ' columns are written back into the row.
                        ReturnString = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId)
                        If ReturnString(0) = "0" Then
                            DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = objDALComm.FuncOtherUserMenuOperations(UniqueId, MnuId, UserId)
                            DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = objDALComm.FuncUserMenuOperations(UniqueId, MnuId, UserId)
                            DetailDs.Tables(0).Rows(0).Item(KeyField1) = UserId
                            DetailDs.Tables(0).Rows(0).Item(KeyField2) = MnuId
                            DetailDs.Tables(0).Rows(0).Item("BrId") = StrBrId
                        Else

                            ' The store returns a wrapper dataset whose first row carries the
                            ' saved record as XML in its XmlStr column, so the data is decoded
                            ' twice. The saved copy then replaces DetailDs entirely, and only BrId
                            ' is refreshed from the header.
                            ds = objTDll.FnXMLToDS(ReturnString(1), "")
                            ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                            DetailDs = ds
                            DetailDs.Tables(0).Rows(0).Item("BrId") = StrBrId
                        End If

                    End If
                    ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, DetailXML, HeaderCol, Operation, StrBrId, "N", "N")
                    ' For modify only, the user status row is read, and its SendToEdit, LstModBy
                    ' and LstModDt values are copied into the header fields evRecModifiedStatus,
                    ' evModifiedBy and evModifiedDate. When the lookup status is not "-1", the
                    ' header is left as it was.
                    If Operation = "M" Then
                        Dim ReturnStringUserStatus() As String
                        Dim DsUserData As DataSet
                        ReturnStringUserStatus = ObjDAL.FuncGetUserStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                        If ReturnStringUserStatus(0) = "-1" Then
                            DsUserData = New DataSet
                            DsUserData = objTDll.FnXMLToDS(ReturnStringUserStatus(1), "")
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsUserData.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsUserData.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsUserData.Tables(0).Rows(0).Item("LstModDt"))
                            DsUserData = Nothing
                        End If
                    End If
                    ' Reached whenever validation passed, whichever data source was used, so the
                    ' fetch reports "-1".
                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                End If

                '======================================================================
                '                Case Else For U - > Modify Operation
            ElseIf Operation = "U" Then
                ' Here the lookup key is the HDU_PK_ID column rather than the joined UserId|MnuId
                ' key.
                DetailXML = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                ' Slot 0 from FnGETUnAuth is returned unchanged. Slot 1 is a wrapper that is
                ' decoded twice, as in the pending-copy path above, and the result replaces
                ' DetailDs.
                ReturnString = objAuth.FnGETUnAuth(UniqueId, DetailXML)
                ds = objTDll.FnXMLToDS(ReturnString(1), "")
                DetailDs = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                objWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, DetailXML, HeaderCol, Operation, StrBrId, "N", "N")
                Dim ReturnStringUserStatus() As String
                Dim DsUserData As DataSet
                ' The key values are read from the replaced DetailDs, so they belong to the
                ' pending copy, not to the request.
                ReturnStringUserStatus = ObjDAL.FuncGetUserStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))

                If ReturnStringUserStatus(0) = "-1" Then
                    DsUserData = New DataSet
                    DsUserData = objTDll.FnXMLToDS(ReturnStringUserStatus(1), "")
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsUserData.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsUserData.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsUserData.Tables(0).Rows(0).Item("LstModDt"))
                    DsUserData = Nothing
                End If
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                '=====================================================================
            ElseIf Operation = "G" Then
                DetailXML = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                ' The draft store also wraps the saved record in an XmlStr column, so it is
                ' decoded twice.
                ReturnString = objDrft.FnGetDraft(UniqueId, DetailXML)
                ds = objTDll.FnXMLToDS(ReturnString(1), "")
                ' The inner decode runs only when the wrapper has a row. With no draft, the outer
                ' dataset stays in place, and the check below sends back message V017 with status
                ' "0".
                If ds.Tables(0).Rows.Count > 0 Then ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")

                If ds.Tables(0).Rows.Count > 0 Then
                    ' The draft id is written back into the decoded row, and FnDraftConfirm later
                    ' reads it from this column to delete the draft.
                    ds.Tables(0).Rows(0)("HDU_PK_ID") = DetailXML
                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                Else
                    ReturnString(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "ERROR", objTDll.FNReadResource("V017", StrLang, "MSG"))
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                End If
            ElseIf Operation = "H" Then
                DetailXML = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")

                Dim UserId As String = DetailDs.Tables(0).Rows(0)(KeyField1)
                Dim MnuId As String = DetailDs.Tables(0).Rows(0)(KeyField2)
                DetailDs.Tables(0).Rows(0).Item("MnuName") = objDALComm.GetMnuName(UniqueId, MnuId)

                ' The _H variants of the DAL take HDU_PK_ID instead of the user id. The tree data
                ' is not refreshed in this branch.
                DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = ObjDAL.FuncOtherUserMenuOperations_H(UniqueId, MnuId, DetailXML)
                DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = ObjDAL.FuncUserMenuOperations_H(UniqueId, MnuId, DetailXML)
                DetailDs.Tables(0).Rows(0).Item(KeyField1) = UserId
                DetailDs.Tables(0).Rows(0).Item(KeyField2) = MnuId

                ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, DetailXML, HeaderCol, Operation, StrBrId, "N", "N")
                Dim ReturnStringUserStatus() As String
                Dim ds1 As DataSet
                ReturnStringUserStatus = ObjDAL.FuncGetUserStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                If ReturnStringUserStatus(0) = "-1" Then
                    ds1 = New DataSet
                    ds1 = objTDll.FnXMLToDS(ReturnStringUserStatus(1), "")
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", ds1.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", ds1.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", ds1.Tables(0).Rows(0).Item("LstModDt"))
                    ds1 = Nothing
                End If
                ReturnString(0) = "-1"
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
            ElseIf Operation = "V" Then
                DetailXML = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
                ObjBL.ScrXmlSchema = ScrXmlSchema
                ObjBL.ScrXmlCaption = ScrXmlCaption
                ' View uses its own validator. On success it fills the same columns as the modify
                ' path, reading the operation lists from objDALComm without any pending-record
                ' lookup.
                ValidationData = ObjBL.FnViewRecordValidation(UniqueId, StrXML)
                If ValidationData(0) = "0" Then
                    ReturnString(0) = "0"
                    strerrmsg = ValidationData(1)
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                Else

                    Dim UserId As String = DetailDs.Tables(0).Rows(0)(KeyField1)
                    Dim MnuId As String = DetailDs.Tables(0).Rows(0)(KeyField2)
                    DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = ObjDAL.GetXMlData(UniqueId)
                    DetailDs.Tables(0).Rows(0).Item("MnuName") = objDALComm.GetMnuName(UniqueId, MnuId)
                    DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueApplicable") = objDALComm.FuncOtherUserMenuOperations(UniqueId, MnuId, UserId)
                    DetailDs.Tables(0).Rows(0).Item("OprtnNew_AssignValueAvailable") = objDALComm.FuncUserMenuOperations(UniqueId, MnuId, UserId)
                    ObjWELNONO.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, DetailXML, HeaderCol, Operation, StrBrId, "N", "N")
                    Dim ReturnStringUserStatus() As String
                    Dim DsUserData As DataSet
                    ReturnStringUserStatus = ObjDAL.FuncGetUserStatus(UniqueId, DetailDs.Tables(0).Rows(0)(KeyField1), DetailDs.Tables(0).Rows(0)(KeyField2))
                    If ReturnStringUserStatus(0) = "-1" Then
                        DsUserData = New DataSet
                        DsUserData = objTDll.FnXMLToDS(ReturnStringUserStatus(1), "")
                        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsUserData.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsUserData.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsUserData.Tables(0).Rows(0).Item("LstModDt"))
                        DsUserData = Nothing
                    End If
                    ReturnString(0) = "-1"
                    ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
                End If
            End If
            ' For an operation tag outside M, N, U, G, H and V, the local array is returned with
            ' both slots left as Nothing.
            Return ReturnString
        Catch ex As Exception
            Throw
        Finally
            ' Runs on each path, including exceptions rethrown above, so the connection named by
            ' UniqueId is always released.
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

#End Region ' Functions -- (Fetch from DB)
#Region " Functions -- (Initialise Page)"

    ''' <summary>
    ''' Prepares the screen for a new entry. The first detail row gets the branch id from the header
    ''' and the tree data from ObjDALComm, and the message is then serialised again with status
    ''' "-1". Because only row 0 is written, the request must carry one detail row.
    ''' </summary>
    Public Function FnInitPage(ByVal StrXML As String) As String()

        Try
            Dim ReturnString(2) As String
            Dim Detail As New DataSet
            Dim DateTime As String

            XMLString = StrXML
            Detail.DataSetName = "DETAIL"

            Call objXMLMsg.FuncGetXMLString(StrXML, HeaderCol, Detail, strerrmsg, ScrXmlSchema)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            Detail.Tables(0).Rows(0).Item("BrId") = StrBrId


            UniqueId = StrScrId & StrCtdBy & DateTime
            ConStr = objGarranixConfig.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            Detail.Tables(0).Rows(0).Item("TreeControl_TreeData") = ObjDALComm.FnGetXMlTreeData(UniqueId)
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detail, strerrmsg)
            ReturnString(0) = "-1"
            Return ReturnString
        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try

    End Function

#End Region ' Functions -- (Initialise Page)
#Region " Functions -- (Save in to DB)"

    ''' <summary>
    ''' Saves according to evOprtnTag: NC inserts, MC modifies, GC confirms a draft, NF creates a
    ''' draft, GF updates a draft, R rejects and A approves. Each helper begins the transaction
    ''' itself and reports failure only through ErrorFlag, and this method commits when ErrorFlag is
    ''' 0 and rolls back otherwise. The reply is the detail data with the collected messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal StrXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DateTime As String
            ErrorFlag = 0
            AllowOvrRide = AllowOverride
            Call objXMLMsg.FuncGetXMLString(StrXML, HeaderCol, DetailDs, strerrmsg, ScrXmlSchema)

            ' The tree column is set to one space before XMLString and the stored copies are
            ' built, which keeps the tree markup out of the saved data.
            DetailDs.Tables(0).Rows(0).Item("TreeControl_TreeData") = " "

            ' XMLString is rebuilt from HeaderCol and DetailDs here, and it is what FnInsert,
            ' FnUpdate and FnReject pass to the privilege DAL calls.
            XMLString = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            DateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            UniqueId = StrScrId & StrCtdBy & DateTime
            ConStr = objGarranixConfig.GetCnStr

            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' This is the field ReturnString returned below. The helpers report failure only
            ' through ErrorFlag, so slot 0 stays "-1" even when the transaction is rolled back.
            ReturnString(0) = "-1"


            If Operation = "NC" Then
                ' The success message is appended whatever value ErrorFlag ends up with.
                Call FnInsert()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"))
            ElseIf Operation = "MC" Then
                Call FnUpdate()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", StrLang, "MSG"))
            ElseIf Operation = "GC" Then

                Call FnDraftConfirm()

                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"))
            ElseIf Operation = "NF" Then
                Call FnInsertDraft()
                ' The draft messages are read with the fixed language "en-US", while the insert,
                ' modify and confirm branches use the user's language.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"))
            ElseIf Operation = "GF" Then
                Call FnUpdateDraft()
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"))
            ElseIf Operation = "R" Then
                ' Reject and approve append their own messages inside the helper.
                Call FnReject()


            ElseIf Operation = "A" Then
                Call FnApprove()


            End If
            If ErrorFlag = 0 Then
                ' Commits the transaction begun by whichever helper ran.
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DetailDs, strerrmsg)
            Return ReturnString
        Catch ex As Exception
            ' Rolls back before rethrowing, so none of a failed helper's writes are committed.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function

#End Region ' Functions -- (Save in to DB)
#Region " Functions -- (Insert)"

    ''' <summary>
    ''' Writes the new privilege rows through FunInsertPrivilages. When FnChkApprv then returns
    ''' anything other than "0", it also stores a copy of the detail data in the unauthorised store
    ''' under the UserId|MnuId key. The method begins the transaction itself and signals failure
    ''' only by setting ErrorFlag, leaving commit or rollback to FnSetToDB.
    ''' </summary>
    Public Function FnInsert() As String
        Try

            Dim XMLStr, History, DetailXML As String, ReturnString() As String
            Dim ReturnString1() As String
            Dim RetVal As String
            ReturnString = New String(3) {}
            ReturnString1 = New String(2) {}

            History = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ' XMLStr holds only the detail dataset and goes to the unauthorised store, while the
            ' DAL insert receives XMLString, the full header-plus-detail message.
            XMLStr = objTDll.FnDSToXML(DetailDs)

            DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
            DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ' The transaction starts here rather than in FnSetToDB, so the commit in FnSetToDB
            ' acts on this transaction.
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ReturnString = ObjDAL.FunInsertPrivilages(UniqueId, XMLString, StrMnuId, History, StrCtdBy, StrCtdDt, Operation)
            ' A status of "0" from the insert marks failure and skips the approval step.
            If ReturnString(0) = "0" Then
                ErrorFlag = 1
            Else
                ReturnString = objAuth.FnChkApprv(UniqueId, StrMnuId)
                If ReturnString(0) <> "0" Then
                    ' With a parent menu id, a pending copy is looked up first, but both outcomes
                    ' of that lookup lead to the same FnInsertUnAuth call.
                    If _ParentMnuId <> "" Then
                        ReturnString1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId)
                        If ReturnString1(0) = "0" Then
                            ReturnString1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId, "", StrCtdBy, StrCtdDt, XMLStr)
                            ' Only "-1" counts as success for FnInsertUnAuth here; any other
                            ' status rolls back the whole save, including the live insert above.
                            If ReturnString1(0) <> "-1" Then
                                RetVal = "0"
                                ErrorFlag = 1
                            End If
                        Else
                            ReturnString1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId, "", StrCtdBy, StrCtdDt, XMLStr)
                            If ReturnString1(0) <> "-1" Then
                                RetVal = "0"
                                ErrorFlag = 1
                            End If
                        End If
                    Else
                        ReturnString1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId, "", StrCtdBy, StrCtdDt, XMLStr)
                        If ReturnString1(0) <> "-1" Then
                            RetVal = "0"
                            ErrorFlag = 1
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region ' Functions -- (Insert)
#Region " Functions -- (Update)"

    ''' <summary>
    ''' Modifies a record. When FnChkApprv returns anything other than "0", the detail data is saved
    ''' in the unauthorised store: it is inserted when no pending copy exists and updated otherwise.
    ''' FunUpdatePrivilages then runs with History forced to "N" and Operation to "M". When no
    ''' approval is needed, the update runs with the values set by FnSetToDB. The transaction is
    ''' begun here, and failure is reported through ErrorFlag.
    ''' </summary>
    Public Function FnUpdate() As String
        Try
            Dim XMLStr, History, DetailXML As String, ReturnString() As String
            Dim ReturnString1() As String
            ReturnString = New String(3) {}
            History = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ' The pending copy here comes from DetailDs.GetXml(), while FnInsert uses FnDSToXML.
            XMLStr = DetailDs.GetXml()

            DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
            DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ReturnString = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If ReturnString(0) <> "0" Then
                ReturnString1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId)
                If ReturnString1(0) = "0" Then
                    ReturnString1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId, "", StrCtdBy, StrCtdDt, XMLStr)
                    If ReturnString1(0) = "0" Then
                        ErrorFlag = 1
                    End If
                Else
                    ReturnString1 = objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId, "", XMLStr, StrCtdBy, StrCtdDt)
                    If ReturnString1(0) = "0" Then
                        ErrorFlag = 1
                    End If
                End If
                ' These lines overwrite the shared fields, so any later code in the same instance
                ' sees Operation as "M" rather than "MC".
                History = "N"
                Operation = "M"
                ReturnString = ObjDAL.FunUpdatePrivilages(UniqueId, XMLString, StrScrId, History, StrCtdBy, StrCtdDt, Operation)
            Else
                ReturnString = ObjDAL.FunUpdatePrivilages(UniqueId, XMLString, StrScrId, History, StrCtdBy, StrCtdDt, Operation)
                If ReturnString(0) = "0" Then
                    ErrorFlag = 1
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region ' Functions -- (Update)
#Region " Functions -- (DraftUpdate)"
    ''' <summary>
    ''' Turns a draft into a record. It reads the draft id, runs FnInsert, which opens the
    ''' transaction, and then deletes the draft in that same transaction. A failure in either step
    ''' sets ErrorFlag, and FnSetToDB rolls back both together.
    ''' </summary>
    Public Function FnDraftConfirm() As String

        Try

            Dim DeleteString(2) As String, Str1 As String

            ' Read before FnInsert runs; FnInsert does not change DetailDs, so this is the draft
            ' id sent with the request.
            Str1 = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")

            Call FnInsert()

            DeleteString = objDrft.FnDeleteDraft(UniqueId, Str1)

            If DeleteString(0) = "0" Then
                ErrorFlag = 1
            End If


        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the detail data as a draft under the UserId|MnuId key, inside a transaction begun
    ''' here. The draft store receives the FnDSToXML output, and a status of "0" sets ErrorFlag.
    ''' </summary>
    Public Function FnInsertDraft() As String

        Try

            Dim RetString(3) As String
            Dim DraftId, DetailXML As String

            DraftId = DetailDs.Tables(0).Rows(0).Item("HDU_PK_ID")
            DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
            DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            RetString = objDrft.FnInsertDraft(UniqueId, StrMnuId, DetailXML, StrBrId, "", objTDll.FnDSToXML(DetailDs), StrCtdBy, StrCtdDt)

            If RetString(0) = "0" Then
                ErrorFlag = 1
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Has no logic of its own: a GF save runs exactly the FnInsertDraft path, and so does
    ''' FnDraftUpdate.
    ''' </summary>
    Public Function FnUpdateDraft() As String

        Call FnInsertDraft()
    End Function
    Public Function FnDraftUpdate() As String

        Call FnInsertDraft()
    End Function

#End Region ' Functions -- (DraftUpdate)   
#Region " Functions -- (Reject)"

    ''' <summary>
    ''' Rejects a pending change in three steps inside one transaction: FnReject on the unauthorised
    ''' store, FunUpdatePrivilages with the current request and Operation "R", and FnDeleteUnAuth to
    ''' remove the pending copy. A status of "0" from any step sets ErrorFlag, so all three steps
    ''' are rolled back together.
    ''' </summary>
    Public Function FnReject() As String
        Try
            Dim ReturnString(3) As String, DetailXML As String
            Dim History As String
            DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
            DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)
            History = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ReturnString = objAuth.FnReject(UniqueId, StrMnuId, DetailXML, StrBrId)
            If ReturnString(0) = "0" Then
                ErrorFlag = 1
            End If
            ReturnString = ObjDAL.FunUpdatePrivilages(UniqueId, XMLString, StrScrId, History, StrCtdBy, StrCtdDt, Operation)
            If ReturnString(0) = "0" Then
                ErrorFlag = 1
            End If
            ReturnString = objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId)
            If ReturnString(0) = "0" Then
                ErrorFlag = 1
            End If
            ' The message depends only on the last step. A result of "-1" from FnDeleteUnAuth
            ' gives P004 and any other status gives E001, even if an earlier step failed; the text
            ' is read in "en-US".
            If ReturnString(0) = "-1" Then
                StrMsgId = "P004"
            Else
                StrMsgId = "E001"
            End If
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", objTDll.FNReadResource(StrMsgId, "en-US", "MSG"))
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region ' Functions -- (Reject)
#Region " Functions -- (Approve)"

    ''' <summary>
    ''' Approves a pending change through FnApprove on the unauthorised store. With status "1", the
    ''' copy returned in slot 1 is written to the live tables and then removed from the pending
    ''' store. Status "2" keeps the transaction and gives message P014. Statuses "3", "4" and "5"
    ''' only choose messages P007, V040 and P008.
    ''' </summary>
    Public Function FnApprove() As String
        Try
            Dim ReturnString(3) As String, Code As Integer
            Dim DetailXML, History As String
            DetailXML = DetailDs.Tables(0).Rows(0)(KeyField1)
            DetailXML = DetailXML & "|" & DetailDs.Tables(0).Rows(0)(KeyField2)

            History = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)
            ReturnString = objAuth.FnApprove(UniqueId, StrMnuId, DetailXML, StrBrId, StrCtdBy, StrCtdDt)
            ' Both "1" and "2" keep the transaction; every other status, including "3" to "5",
            ' marks it for rollback in FnSetToDB.
            If ReturnString(0) <> "1" And ReturnString(0) <> "2" Then
                ErrorFlag = 1
            End If
            If ReturnString(0) = "1" Then
                ds = objTDll.FnXMLToDS(ReturnString(1), "")
                ' The wrapper dataset holds the stored record XML in the first column of its first
                ' row, and that XML is decoded a second time to get the approved detail data.
                ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                ' The live update receives a message rebuilt from the current header and the
                ' approved data, not the request's XMLString, so the stored copy is what gets
                ' written. The shared ds field is overwritten in the process.
                ReturnString = ObjDAL.FunUpdatePrivilages(UniqueId, objXMLMsg.FuncSetXMLString(HeaderCol, ds, strerrmsg), StrScrId, History, StrCtdBy, StrCtdDt, Operation)
                '=======================================================================
                If ReturnString(0) = "0" Then
                    ErrorFlag = 1
                End If
                ReturnString = objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, DetailXML, StrBrId)
                If ReturnString(0) = "0" Then
                    ErrorFlag = 1
                End If
                If ReturnString(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            ElseIf ReturnString(0) = "2" Then
                StrMsgId = "P014"
                ' This rewrites only the local array. FnSetToDB returns its own field, so the
                ' caller sees the outcome through the message and through the commit or rollback.
                ReturnString(0) = "-1"
            ElseIf ReturnString(0) = "3" Then
                StrMsgId = "P007"
            ElseIf ReturnString(0) = "4" Then
                StrMsgId = "V040"
            ElseIf ReturnString(0) = "5" Then
                StrMsgId = "P008"
            End If
            ' The chosen message is read in the user's browser language and appended to the
            ' collected messages.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", objTDll.FNReadResource(StrMsgId, StrLang, "MSG"))
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region ' Functions -- (Approve)
#Region " Function -- (List Item ) "

    'Validate is combined in FnSetToDB

    Public Function FnRtnListItem(ByVal Purpose As String, ByVal XMLString As String) As String

        ' The local ds, ObjWELNONO and objTDll shadow the class fields, so the list lookup leaves
        ' the shared state of the class untouched. FuncInitComp is called on the new instance
        ' before FnRtnListItem, and the result is returned as XML.
        Try
            Dim ds As New DataSet
            Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
            Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
            Dim ConStr As String
            ds = New DataSet

            Call ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(ConStr, Purpose, Nothing, Nothing)
            Return objTDll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region ' Function -- (List Item )
#Region " Function -- (Set Tag Value)"

    ''' <summary>
    ''' Replaces the content of the first element named TagName and returns the whole document as a
    ''' string; for example, "&lt;r&gt;&lt;t&gt;1&lt;/t&gt;&lt;/r&gt;" with TagName "t" and value
    ''' "2" gives "&lt;r&gt;&lt;t&gt;2&lt;/t&gt;&lt;/r&gt;". Because InnerXml is assigned, value is
    ''' parsed as markup, so text with a bare "&lt;" or "&amp;" throws an XmlException. When no
    ''' element has that name, node is Nothing and the assignment throws a NullReferenceException.
    ''' </summary>
    Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String
        Dim xmlDoc As New XmlDocument()
        ' With no resolver set, LoadXml does not fetch any external DTDs or entities that the
        ' input refers to.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(XMLStr)

        ' GetElementsByTagName matches at any depth in document order, so only the first match
        ' changes.
        Dim node As XmlElement = xmlDoc.GetElementsByTagName(TagName).Item(0)
        node.InnerXml = value
        Dim val As String
        val = xmlDoc.InnerXml

        Return val
    End Function

#End Region ' Function -- (Set Tag Value)
#Region " Function -- (Get Tag Value)"

    ''' <summary>
    ''' Declared Shared, so it needs no instance. It returns the inner markup of the first element
    ''' named TagName, keeping child tags:
    ''' "&lt;r&gt;&lt;t&gt;&lt;b&gt;x&lt;/b&gt;&lt;/t&gt;&lt;/r&gt;" with "t" gives
    ''' "&lt;b&gt;x&lt;/b&gt;", not "x". When no element matches, it returns a zero-length string.
    ''' </summary>
    Public Shared Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String

        Dim xmlDoc As New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(Str)

        Dim nodList As XmlNodeList
        nodList = xmlDoc.GetElementsByTagName(TagName)

        If nodList.Count > 0 Then
            Return nodList.Item(0).InnerXml
        Else : Return "" 'No node with given name  
        End If

    End Function

#End Region ' Function -- (Get Tag Value)

End Class
End Namespace
