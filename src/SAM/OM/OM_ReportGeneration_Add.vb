Option Explicit On

Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO

Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL


Namespace SAM.OM

    ''' <summary>
    ''' Public entry points FnInitPage, FnFetchFrmDB, FnSetToDB, FnDeleteFrmDB and FnCallFrmUIEvent
    ''' parse request XML into a header collection and a DataSet. They dispatch on the evOprtnTag
    ''' header or on a control and event name, and mostly return a string array whose element 0 is a
    ''' status code and element 1 the rebuilt XML. FnSetToDB stores the parsed request in fields
    ''' before calling FnInsert, FnUpdate, FnDraftConfirm, FnInsertDraft, FnUpdateDraft, FnReject or
    ''' FnApprove. Those helpers therefore depend on that state and report back through ErrorFlag
    ''' and strerrmsg.
    ''' </summary>
    Public Class OM_ReportGeneration_Add
        ''' <summary>
        ''' Methods declare a local ObjBl. Because VB names are case-insensitive, that local shadows
        ''' this field inside those methods.
        ''' </summary>
        Private OBjBL As New BL_ReportGeneration_Add
        ''' <summary>
        ''' Column names of the two-part report key. FnInsert, FnUpdate, FnInsertDraft and FnApprove
        ''' declare locals with the same names and values, and those locals shadow these fields.
        ''' </summary>
        Private ReadOnly KeyField1 As String = "RoutineRptCode"
        Private ReadOnly KeyField2 As String = "RptCode"
        ''' <summary>
        ''' Message resource key chosen by FnReject and FnApprove. Being a field, it keeps its last
        ''' value between calls, and FnApprove reuses that value when the approve status matches
        ''' none of its cases.
        ''' </summary>
        Private StrMsgId As String
        ''' <summary>
        ''' Draft primary key read from TBLCONTROLDEF.HDU_PK_ID in FnSetToDB; FnDraftConfirm deletes
        ''' the draft with it after inserting the record.
        ''' </summary>
        Private strPKID As String
        ''' <summary>
        ''' StrMnuId through StrBrId hold header values that FnSetToDB reads from the request, and
        ''' the helper methods read them afterwards. They are only meaningful once FnSetToDB has
        ''' parsed a request on this instance; some read paths also overwrite StrBrId, StrScrId or
        ''' StrLang.
        ''' </summary>
        Private StrMnuId As String
        Private StrScrId As String
        Private StrCtdBy As String
        Private StrCtdDt As String
        Private StrBrId As String
        ''' <summary>
        ''' The evOprtnTag of the last FnSetToDB request; FnUpdate, FnReject and FnApprove pass it
        ''' on to ObjDal.FnUpdate.
        ''' </summary>
        Private Operation As String
        ''' <summary>
        ''' Transaction key built in FnSetToDB. Each helper passes it to its data-access calls so
        ''' they use the connection and transaction FnSetToDB opened under that key.
        ''' </summary>
        Private UniqueId As String
        Private ConStr As String
        Private StrLang As String
        Private XMLString As String
        ''' <summary>
        ''' Message XML built up by FuncAppendMessage. Because it is a field, messages appended
        ''' inside a helper are included when FnSetToDB serializes the response.
        ''' </summary>
        Private strerrmsg As String
        ''' <summary>
        ''' Declared as String but assigned the numbers 0 or 1. FnSetToDB resets it, FnInsert and
        ''' FnUpdate set it to 1 on failure, and FnSetToDB commits only while it still equals 0.
        ''' </summary>
        Private ErrorFlag As String
        ''' <summary>
        ''' Indices 0 to 2; FnSetToDB uses element 0 as the status and element 1 as the response
        ''' XML. Other methods declare local arrays with the same name.
        ''' </summary>
        Private ReturnString(2) As String
        Private _ScrXmlCaption As String
        Private _ScrXmlSchema As String
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' Request data parsed by FnSetToDB. The helpers read the report key from row 0 of its
        ''' first table and serialize the whole set as the record payload.
        ''' </summary>
        Private Detailds As New DataSet
        ''' <summary>
        ''' Header entries filled by FuncGetXMLString and handed back to FuncSetXMLString, so header
        ''' values changed with FnChngEntColValues reach the response. FnInitPage and FnDeleteFrmDB
        ''' use a local array of the same name instead.
        ''' </summary>
        Private HeaderCol() As Collection
        Private objXMLMsg As New clsXMLMessage
        Private objWELNONOGEN As New clsWELNONOGEN
        Private objBbkConfig As New CBS_Config
        ''' <summary>
        ''' Connection used by FnSetToDB for its transaction; FnFetchFrmDB, FnDeleteFrmDB and
        ''' FnCallFrmUIEvent each create a local DAComCon with the same name.
        ''' </summary>
        Private ObjDB As New DAComCon
        Private ObjtDll As New StrManip
        Private objDrft As New DAL_Draft
        Private objAuth As New TTUnAuthorized
        Private ObjDal As New clsDAL_ReportGeneration_Add
        ''' <summary>
        ''' Request dataset shared by FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent. FnFetchFrmDB
        ''' and FnApprove replace it with data read back from storage.
        ''' </summary>
        Private Ds As New DataSet


        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property
        ''' <summary>
        ''' FnInsert branches on whether this value is empty.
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
        ''' Copied onto the business or data-access object before database work in the fetch, save
        ''' and UI-event paths.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property

        ''' <summary>
        ''' Passed to every FuncGetXMLString call in this class as the schema for parsing request
        ''' XML, and copied onto ObjBl or ObjDal.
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
        ''' Prepares the initial page without opening a connection. It parses the request, stamps
        ''' the caller's evBrId into TBLCONTROL.OprBrID, and returns "-1" with the rebuilt XML. A
        ''' request without a TBLCONTROL table holding at least one row makes the indexing throw,
        ''' and the exception is rethrown.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As String) As String()

            Dim Ds1 As New DataSet
            ' These locals shadow the HeaderCol and objXMLMsg fields, so of the class state this
            ' method only writes StrBrId.
            Dim HeaderCol() As Collection
            Dim objXMLMsg As New clsXMLMessage
            Dim strInitErrMsg As String

            Try
                Dim ReturnString(2) As String


                ' The DataSet name becomes the root element when the set is written as XML.
                Ds1.DataSetName = "DETAIL"

                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds1, strInitErrMsg, _ScrXmlSchema)

                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                Ds1.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrBrId
                ReturnString(0) = "-1"

                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds1, strInitErrMsg)

                Return ReturnString

            Catch ex As Exception
                Throw
            Finally
                ' References are cleared after the Return value was computed, so the returned
                ' array is unaffected.
                Ds1 = Nothing
                HeaderCol = Nothing
                objXMLMsg = Nothing
            End Try

        End Function
        ''' <summary>
        ''' Loads a report definition for display according to evOprtnTag: M, N, G, U, H and V each
        ''' have a branch. Any other tag reaches End Function, which yields Nothing. A connection
        ''' keyed by IndxValue is opened without a transaction, and the Finally block closes that
        ''' key on every exit.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
            ' These locals shadow the UniqueId, StrCtdBy, StrCtdDt, StrMnuId, Operation and ObjDB
            ' fields. Only StrBrId, StrScrId, StrLang, Ds, HeaderCol and strerrmsg persist on the
            ' instance afterwards.
            Dim UniqueId As String
            Dim strCnStr As String

            Dim strRoutineRptCode As String
            Dim strRptCode As String
            Dim strrptParamCd As String
            Dim StrCtdBy As String
            Dim StrCtdDt As String
            Dim i As Integer
            Dim StrMnuId As String
            Dim IndxValue As String

            Dim ObjDB As New DAComCon
            Dim ObjBl As BL_ReportGeneration_Add
            Dim ObjDr As DAL_Draft
            Dim objCBS As clsWELNONO = New clsWELNONO
            Dim Operation As String
            Dim DsPrnt As DataSet

            Dim PrimaryKeyId As String
            Dim ReturnString(2) As String

            ObjBl = New BL_ReportGeneration_Add
            ObjDr = New DAL_Draft
            DsPrnt = New Data.DataSet

            Try
                Dim InitString(2) As String

                ' Fills the HeaderCol and Ds fields. Later branches either modify Ds in place or
                ' replace it with data read from storage.
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)


                Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
                ' HDU_PK_ID is the key the G and U branches fetch by. It is read before dispatch,
                ' so TBLCONTROLDEF must be present with a row for every tag.
                PrimaryKeyId = Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                strCnStr = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                UniqueId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

                ' Connection key formed from menu id, user id and evDateTime, e.g. "M01" & "u7" &
                ' "123" gives "M01u7123". The same string must reach every data-access call and
                ' the close in Finally.
                IndxValue = StrMnuId & StrCtdBy & UniqueId
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

                strRoutineRptCode = Ds.Tables("FRW_tSchldRpts").Rows(0)("RoutineRptCode")
                strRptCode = Ds.Tables("FRW_tSchldRpts").Rows(0)("RptCode")

                ' The parameter code joins the two key parts with a pipe, e.g. RoutineRptCode "R1"
                ' and RptCode "X9" give "R1|X9". The authorization and status calls identify the
                ' record by it.
                strrptParamCd = strRoutineRptCode & "|" & strRptCode
                ObjDB.FuncCreateConnection(IndxValue, strCnStr)
                ' The shared objAuth is initialised here, before FnFetchFrmUnAuth or FnGETUnAuth
                ' is called on it.
                objAuth.FuncInitComp()

                strRoutineRptCode = Ds.Tables("FRW_tSchldRpts").Rows(0)("RoutineRptCode")
                strRptCode = Ds.Tables("FRW_tSchldRpts").Rows(0)("RptCode")

                strrptParamCd = strRoutineRptCode & "|" & strRptCode
                ObjBl.ScrXmlCaption = _ScrXmlCaption
                ObjBl.ScrXmlSchema = _ScrXmlSchema

                ' M: load for modification. A "0" from FnChkOperationRptCode stops the load and
                ' returns element 1 as the message with status "0". Otherwise a pending
                ' unauthorized copy is preferred over the stored record.
                If Operation = "M" Then

                    InitString = ObjBl.FnChkOperationRptCode(IndxValue, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                    If InitString(0) = "0" Then
                        strerrmsg = InitString(1)
                        InitString(0) = "0"
                        InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                    Else

                        ' Looks up a pending copy by menu, parameter code and branch. The status
                        ' selects one of three paths: "6", any other non-"0" value, or "0".
                        InitString = objAuth.FnFetchFrmUnAuth(IndxValue, StrMnuId, strrptParamCd, StrBrId)

                        ' Status "6" returns the request dataset with message P010 appended, and
                        ' element 0 stays "6" for the caller.
                        If InitString(0) = "6" Then

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", ObjtDll.FNReadResource("P010", StrLang, "MSG"), "")
                            InitString(1) = strerrmsg
                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                        ElseIf InitString(0) <> "0" Then
                            ' The status lookup writes into the ReturnString field. A "-1" copies
                            ' SendToEdit, LstModBy and LstModDt into header entries so the
                            ' response carries them.
                            ReturnString = ObjDal.FuncGetRptStatus(IndxValue, strRoutineRptCode, strRptCode)


                            If ReturnString(0) = "-1" Then
                                Dim DsUnAuth As New DataSet
                                DsUnAuth = ObjtDll.FnXMLToDS(ReturnString(1), "")
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsUnAuth.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsUnAuth.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsUnAuth.Tables(0).Rows(0)("LstModDt"))
                                DsUnAuth = Nothing
                            End If

                            ' The pending copy is wrapped. The first parse yields a table whose
                            ' XmlStr column holds the saved form XML, and the second parse turns
                            ' that back into the form dataset.
                            Ds = ObjtDll.FnXMLToDS(InitString(1), "")
                            Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                            strXml = Ds.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml")

                            DsPrnt = ObjtDll.FnXMLToDS(strXml, "")
                            ' Sets GrdRecStatus to "U" on every grid row before the grid XML is
                            ' written back into TBLCONTROL. An empty grid leaves the loop
                            ' unexecuted.
                            For i = 0 To DsPrnt.Tables(0).Rows.Count - 1
                                DsPrnt.Tables(0).Rows(i)("GrdRecStatus") = "U"
                            Next
                            Ds.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") = ObjtDll.FnDSToXML(DsPrnt)

                            objCBS.FnReturnRecStatusEnt(IndxValue, StrLang, StrMnuId, strrptParamCd, HeaderCol, Operation, StrBrId, "N", "N")

                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Else
                            ' No pending copy exists, so the stored record is read. The response
                            ' is assembled in docds31 from the stored FRW_tSchldRpts table plus
                            ' the request's FRW_tSchldRptsParams and TBLCONTROL tables.
                            InitString = ObjDal.FnSelect(IndxValue, strRoutineRptCode, strRptCode)

                            Dim docds21 As New DataSet
                            Dim docds31 As New DataSet
                            Dim docds41 As New DataSet
                            docds31.DataSetName = "DETAIL"

                            Dim dt21 As New DataTable

                            ' A "1" skips the assembly, yet the empty DETAIL dataset is still
                            ' serialized and returned with "-1".
                            If InitString(0) <> "1" Then
                                docds21 = ObjtDll.FnXMLToDS(InitString(1), "")
                                ' Tables are copied because an ADO.NET DataTable can belong to
                                ' only one DataSet, and adding the original would throw.
                                dt21 = docds21.Tables("FRW_tSchldRpts").Copy()
                                docds31.Tables.Add(dt21)
                                dt21 = Ds.Tables("FRW_tSchldRptsParams").Copy()
                                docds31.Tables.Add(dt21)
                                dt21 = Ds.Tables("TBLCONTROL").Copy()
                                docds31.Tables.Add(dt21)

                                ' With the header table removed, only the stored parameter rows
                                ' remain. They are renamed ITEMDET inside a set named NewDataSet
                                ' and written in attribute form into RPTGRD_GrdXml.
                                docds21.Tables.Remove("FRW_tSchldRpts")
                                docds21.Tables("FRW_tSchldRptsParams").TableName = "ITEMDET"
                                docds21.DataSetName = "NewDataSet"
                                docds31.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") = ObjtDll.FnXMLInAttrFrmt(docds21)

                                objCBS.FnReturnRecStatusEnt(IndxValue, StrLang, StrMnuId, strrptParamCd, HeaderCol, Operation, StrBrId, "N", "N")
                                '------------------based upon CheckOut , it will set the Enable/Disable property to UI elements

                                InitString = ObjDal.FuncGetRptStatus(IndxValue, strRoutineRptCode, strRptCode)
                                ' Same header update as in the pending-copy path, this time using
                                ' the status of the stored record.
                                If InitString(0) = "-1" Then

                                    Dim DsUnAuth As New DataSet
                                    DsUnAuth = ObjtDll.FnXMLToDS(InitString(1), "")
                                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DsUnAuth.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", DsUnAuth.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", DsUnAuth.Tables(0).Rows(0)("LstModDt"))
                                End If

                            End If

                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, docds31, strerrmsg)
                            InitString(0) = "-1"
                        End If
                    End If

                    Return InitString
                ElseIf Operation = "N" Then
                    ' N: new record. Unlike M, a "-1" here stops the load and returns that
                    ' element's message with status "0", while a "0" continues to
                    ' FnChkValidRptCode.
                    InitString = ObjBl.FnChkOperationRptCode(IndxValue, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                    If InitString(0) = "-1" Then
                        InitString(0) = "0"
                        strerrmsg = InitString(1)
                        InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return InitString
                    ElseIf InitString(0) = "0" Then
                        ' A "0" from FnChkValidRptCode returns its message. Any other result
                        ' returns the request XML with the status element FnChkValidRptCode
                        ' supplied.
                        InitString = ObjBl.FnChkValidRptCode(IndxValue, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                        If InitString(0) = "0" Then
                            strerrmsg = InitString(1)
                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Else
                            InitString(1) = "-1"

                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        End If
                        Return InitString
                    ElseIf InitString(0) = "0" Then
                        InitString = ObjBl.FnChkOperationRptCode(IndxValue, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                        InitString(0) = "-1"
                        InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return InitString
                    End If
                ElseIf Operation = "G" Then
                    ' G: reloads a draft by the request's primary key and unwraps its XmlStr
                    ' payload. The key is written back into HDU_PK_ID so a later NF, GF or GC save
                    ' deletes that same draft.
                    InitString = ObjDr.FnGetDraft(IndxValue, PrimaryKeyId)
                    Ds = ObjtDll.FnXMLToDS(InitString(1), "")
                    Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                    Ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = PrimaryKeyId
                    InitString(0) = "-1"
                    InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return InitString
                ElseIf Operation = "U" Then
                    ' U: reloads a pending unauthorized record by primary key. The status element
                    ' from FnGETUnAuth is returned unchanged.
                    InitString = objAuth.FnGETUnAuth(IndxValue, PrimaryKeyId)
                    Ds = ObjtDll.FnXMLToDS(InitString(1), "")
                    Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)("XmlStr"), "")
                    ''''''''''''''''''''''This function triggers down when Operation "U" is chosen
                    objCBS.FnReturnRecStatusEnt(IndxValue, StrLang, StrMnuId, strrptParamCd, HeaderCol, Operation, StrBrId, "N", "N")
                    InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    Return InitString
                ElseIf Operation = "H" Then
                    Dim docds1 As New DataSet

                    Dim strSaveStBar(2) As String
                    ' H: builds the same DETAIL response as the stored-record path of M, but
                    ' FnSelect_H supplies the data.
                    InitString = ObjDal.FnSelect_H(IndxValue, strRoutineRptCode, strRptCode)

                    Dim docds2 As New DataSet
                    Dim docds3 As New DataSet
                    Dim docds4 As New DataSet
                    Dim docds5 As New DataSet

                    docds3.DataSetName = "DETAIL"

                    Dim dt1 As New DataTable
                    If InitString(0) <> "1" Then
                        docds2 = ObjtDll.FnXMLToDS(InitString(1), "")
                        dt1 = docds2.Tables("FRW_tSchldRpts").Copy()
                        docds3.Tables.Add(dt1)
                        dt1 = Ds.Tables("FRW_tSchldRptsParams").Copy()
                        docds3.Tables.Add(dt1)
                        dt1 = Ds.Tables("TBLCONTROL").Copy()
                        docds3.Tables.Add(dt1)

                        docds2.Tables.Remove("FRW_tSchldRpts")
                        docds2.Tables("FRW_tSchldRptsParams").TableName = "ITEMDET"
                        docds2.DataSetName = "NewDataSet"
                        docds3.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") = ObjtDll.FnXMLInAttrFrmt(docds2)

                        objCBS.FnReturnRecStatusEnt(IndxValue, StrLang, StrMnuId, strrptParamCd, HeaderCol, Operation, StrBrId, "N", "N")
                        '------------------based upon CheckOut , it will set the Enable/Disable property to UI elements
                        InitString = ObjDal.FuncGetRptStatus(IndxValue, strRoutineRptCode, strRptCode)
                        If InitString(0) = "-1" Then
                            docds5 = ObjtDll.FnXMLToDS(InitString(1), "")
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", docds5.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", docds5.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", docds5.Tables(0).Rows(0)("LstModDt"))
                        End If

                        InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, docds3, strerrmsg)
                        InitString(0) = "-1"
                        Return InitString
                    Else

                        If strSaveStBar(0) = "-1" Then
                            Ds.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") = strSaveStBar(1)
                            InitString(0) = "-1"
                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        End If
                        objCBS.FnReturnRecStatusEnt(IndxValue, StrLang, StrMnuId, strrptParamCd, HeaderCol, Operation, StrBrId, "N", "N")
                        InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        InitString(0) = "-1"

                        Return InitString
                    End If
                ElseIf Operation = "V" Then

                    ' V: read-only view. A "0" from FnChkOperationRptCode stops the view as in M;
                    ' otherwise FnViewSelect supplies the stored record.
                    InitString = ObjBl.FnChkOperationRptCode(IndxValue, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                    If InitString(0) = "0" Then
                        strerrmsg = InitString(1)
                        InitString(0) = "0"
                        InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Return InitString
                    Else
                        InitString = ObjDal.FnViewSelect(IndxValue, strRoutineRptCode, strRptCode, strerrmsg, StrLang)

                        Dim docds21 As New DataSet
                        Dim docds31 As New DataSet
                        Dim docds41 As New DataSet
                        Dim docds51 As New DataSet
                        docds31.DataSetName = "DETAIL"

                        Dim dt21 As New DataTable

                        If InitString(0) <> "1" Then
                            docds21 = ObjtDll.FnXMLToDS(InitString(1), "")
                            dt21 = docds21.Tables("FRW_tSchldRpts").Copy()
                            docds31.Tables.Add(dt21)
                            dt21 = Ds.Tables("FRW_tSchldRptsParams").Copy()
                            docds31.Tables.Add(dt21)
                            dt21 = Ds.Tables("TBLCONTROL").Copy()
                            docds31.Tables.Add(dt21)

                            docds21.Tables.Remove("FRW_tSchldRpts")
                            docds21.Tables("FRW_tSchldRptsParams").TableName = "ITEMDET"
                            docds21.DataSetName = "NewDataSet"
                            docds31.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") = ObjtDll.FnXMLInAttrFrmt(docds21)

                            objCBS.FnReturnRecStatusEnt(IndxValue, StrLang, StrMnuId, strrptParamCd, HeaderCol, Operation, StrBrId, "N", "N")
                            '------------------based upon CheckOut , it will set the Enable/Disable property to UI elements
                            InitString = ObjDal.FuncGetRptCodeStatus(IndxValue, strRoutineRptCode, strRptCode)
                            If InitString(0) = "-1" Then
                                docds51 = ObjtDll.FnXMLToDS(InitString(1), "")
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", docds51.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedBy", docds51.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(HeaderCol, "evModifiedDate", docds51.Tables(0).Rows(0)("LstModDt"))
                            End If
                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, docds31, strerrmsg)
                            InitString(0) = "-1"
                            Return InitString
                        ElseIf InitString(0) = "-1" Then
                            Ds.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") = InitString(1)

                            InitString(0) = "-1"
                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        Else
                            ' Reached when FnViewSelect returns "1". Status "0" and message P019
                            ' are returned with the request dataset.
                            InitString(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "Process", ObjtDll.FNReadResource("P019", StrLang, "MSG"), "")
                            InitString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                        End If
                    End If


                    Return InitString

                End If

            Catch ex As Exception
                Throw
            Finally
                ' Runs on every exit, including rethrown exceptions, and releases the connection
                ' stored under IndxValue.
                ObjDB.FuncCloseConnection(IndxValue)
            End Try

        End Function


        ''' <summary>
        ''' Saves the form inside one serializable transaction. It parses the request into the
        ''' fields the helpers read and dispatches on evOprtnTag (NC, MC, GC, NF, GF, R, A). It then
        ''' commits if ErrorFlag is still 0 and rolls back otherwise. Any exception rolls back and
        ''' is rethrown, and Finally closes the connection.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

            Dim ObjBl As BL_ReportGeneration_Add
            Dim strRoutineRptCode As String
            Dim strRptCode As String
            Dim strDateTime As String
            Dim strrptParamCd As String

            Try
                ObjBl = New BL_ReportGeneration_Add
                ' ErrorFlag must be reset because it is an instance field; a 1 left from an
                ' earlier save would otherwise roll this one back.
                ErrorFlag = 0
                XMLString = strXml

                ' Fills the Detailds and HeaderCol fields that FnInsert, FnUpdate, FnInsertDraft,
                ' FnReject and FnApprove read.
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Detailds, strerrmsg, _ScrXmlSchema)

                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                strDateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")

                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
                strRoutineRptCode = Detailds.Tables(0).Rows(0)("RoutineRptCode")
                strRptCode = Detailds.Tables(0).Rows(0)("RptCode")
                strrptParamCd = strRoutineRptCode & "|" & strRptCode
                strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Transaction key formed from screen id, user id and evDateTime, e.g. "S02" & "u7"
                ' & "123" gives "S02u7123". The read paths key by menu id instead; the helpers use
                ' this value through the UniqueId field.
                UniqueId = StrScrId & StrCtdBy & strDateTime
                ConStr = objBbkConfig.GetCnStr

                ObjDB.FuncCreateConnection(UniqueId, ConStr)
                ' Every helper call below passes the same UniqueId, so each runs on this
                ' serializable transaction.
                ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                ' Default status. NF, GF, R and A never change element 0, so they return "-1"
                ' whatever ErrorFlag ends as.
                ReturnString(0) = "-1"
                ObjBl.ScrXmlCaption = _ScrXmlCaption
                ObjBl.ScrXmlSchema = _ScrXmlSchema

                If Operation = "NC" Then
                    ' NC: confirm a new record. A "-1" from FnChkOperationRptCode returns at once
                    ' with status "0". That Return bypasses both commit and rollback, so only the
                    ' Finally close runs.
                    ReturnString = ObjBl.FnChkOperationRptCode(UniqueId, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                    If ReturnString(0) = "-1" Then
                        strerrmsg = ReturnString(1)
                        ReturnString(0) = "0"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    Else
                        ' FnInsert reports failure only through ErrorFlag. The flag selects P006
                        ' or E001 here, and commit or rollback below.
                        Call FnInsert(strXml)
                        If ErrorFlag = 0 Then
                            ReturnString(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")
                        Else
                            ReturnString(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", StrLang, "MSG"), "")
                        End If

                    End If

                ElseIf Operation = "MC" Then
                    ' MC: confirm a modification. A "0" returns at once with its message, and "-1"
                    ' runs FnUpdate. Other values keep element 0 as returned and reach the commit
                    ' step with ErrorFlag 0.
                    ReturnString = ObjBl.FnChkOperationRptCode(UniqueId, strRoutineRptCode, strRptCode, strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString

                    ElseIf ReturnString(0) = "-1" Then
                        If ReturnString(0) = "0" Then
                            strerrmsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                            Return ReturnString
                        Else
                            FnUpdate()
                            If ErrorFlag = 0 Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", ObjtDll.FNReadResource("P001", StrLang, "MSG"), "")
                                ReturnString(0) = "-1"
                            Else
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", ObjtDll.FNReadResource("E001", StrLang, "MSG"), "")
                                ReturnString(0) = "0"
                            End If

                        End If

                    End If
                ElseIf Operation = "GC" Then
                    ' GC: inserts the draft's data as a record, then deletes the draft. P006 is
                    ' appended regardless, but ErrorFlag from FnInsert still decides between
                    ' commit and rollback.
                    Call FnDraftConfirm(strXml)
                    ReturnString(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", ObjtDll.FNReadResource("P006", StrLang, "MSG"), "")

                ElseIf Operation = "NF" Then

                    ' NF and GF both end in FnInsertDraft, which deletes the draft row keyed by
                    ' HDU_PK_ID and inserts the current form.
                    Call FnInsertDraft()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")
                ElseIf Operation = "GF" Then

                    Call FnUpdateDraft()
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", ObjtDll.FNReadResource("P005", StrLang, "MSG"), "")

                ElseIf Operation = "R" Then
                    ' FnReject and FnApprove append their own messages and leave ErrorFlag alone,
                    ' so their changes are committed.
                    Call FnReject()

                ElseIf Operation = "A" Then
                    Call FnApprove()

                End If

                If ErrorFlag = 0 Then
                    ObjDB.FuncCommitTransaction(UniqueId)
                Else
                    ObjDB.FuncRollbackTransaction(UniqueId)
                End If
                ' The response serializes Detailds, so the dataset FnApprove reloads into Ds is
                ' not part of it.
                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)

                Return ReturnString

            Catch ex As Exception
                ' Rollback under the same key before rethrowing; the Finally close still runs
                ' afterwards.
                ObjDB.FuncRollbackTransaction(UniqueId)
                Throw
            Finally
                ObjDB.FuncCloseConnection(UniqueId)
            End Try

        End Function

        ''' <summary>
        ''' Deletes the report definition. Pending unauthorized entries for the parameter code are
        ''' removed first, and the stored record only if that call returns "-1". The transaction
        ''' commits only when both return "-1"; otherwise it rolls back and the returned message is
        ''' sent.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()

            ' These locals shadow the HeaderCol, UniqueId, ConStr, Operation, StrMnuId and ObjDB
            ' fields. The parsed data still lands in the shared Ds field.
            Dim HeaderCol() As Collection
            Dim StrCtdBy As String
            Dim StrCtdDt As String
            Dim strDateTime As String
            Dim StrBrnCd As String
            Dim ConStr As String
            Dim UniqueId As String
            Dim StrMnuId As String
            Dim strrptParamCd As String
            Dim strRoutineRptCode As String
            Dim strRptCode As String
            Dim Operation As String

            Dim ObjDB As New DAComCon
            Dim ObjBl As New clsWELNONO
            Dim docds31 As New DataSet
            Dim objUnAuth As New TTUnAuthorized

            Try

                Dim DeleteString(2) As String
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)

                Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")

                ConStr = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrnCd = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                strDateTime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                ' Same menu-based key format as FnFetchFrmDB.
                UniqueId = StrMnuId & StrCtdBy & strDateTime
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

                ' The key is read from row 0 of the first request table, so that table must hold
                ' both RoutineRptCode and RptCode.
                strRoutineRptCode = Ds.Tables(0).Rows(0)("RoutineRptCode")
                strRptCode = Ds.Tables(0).Rows(0)("RptCode")
                strrptParamCd = strRoutineRptCode & "|" & strRptCode
                ObjDB.FuncCreateConnection(UniqueId, ConStr)
                ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                ObjDal.ScrXmlSchema = ScrXmlSchema
                DeleteString = objUnAuth.FnDelUnAuthRecs(UniqueId, StrMnuId, strrptParamCd, StrBrnCd)
                If DeleteString(0) = "-1" Then
                    DeleteString = ObjDal.FnDelete(UniqueId, strRoutineRptCode, strRptCode)
                End If
                If DeleteString(0) = "-1" Then
                    DeleteString(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", ObjtDll.FNReadResource("P002", StrLang, "MSG"), "")

                    DeleteString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                Else
                    ' On failure, element 1 holds the message from whichever call failed, and it
                    ' is used as the response message.
                    DeleteString(0) = "0"
                    strerrmsg = DeleteString(1)
                    DeleteString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                End If

                If DeleteString(0) = "-1" Then
                    ObjDB.FuncCommitTransaction(UniqueId)
                Else
                    ObjDB.FuncRollbackTransaction(UniqueId)
                End If

                Return DeleteString

            Catch ex As Exception
                ObjDB.FuncRollbackTransaction(UniqueId)
                Throw
            Finally
                ObjDB.FuncCloseConnection(UniqueId)
            End Try

        End Function

        ''' <summary>
        ''' Handles a UI event on the server and, having no declared return type, returns Object.
        ''' Only TextChanged on TXTRptCode does work: it fills or clears the parameter name, value
        ''' and table name of the first FRW_tSchldRptsParams row from the code's stored status. Any
        ''' other control or event echoes strxml back with "-1".
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal strxml As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As String)

            Dim DsTemp As DataSet
            Dim IndxValue As String
            Dim UniqueId As String

            Dim strRoutineRptCode As String
            Dim strRptCode As String
            Dim ConStr As String
            Dim StrCtdBy As String
            Dim StrCtdDt As String
            Dim StrMnuId As String


            Dim ObjDB As New DAComCon
            Dim ObjBl As BL_ReportGeneration_Add
            Dim ObjDr As DAL_Draft
            Dim objCBS As clsWELNONO = New clsWELNONO
            Dim Operation As String

            ObjBl = New BL_ReportGeneration_Add
            ObjDr = New DAL_Draft
            DsTemp = New DataSet

            Try
                Dim ReturnString(2) As String
                objXMLMsg.FuncGetXMLString(strxml, HeaderCol, Ds, strerrmsg, _ScrXmlSchema)

                Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
                ConStr = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                UniqueId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
                IndxValue = StrMnuId & StrCtdBy & UniqueId
                StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
                ' Each variable holds the other column: strRoutineRptCode gets RptCode, and
                ' strRptCode gets RoutineRptCode. The call below passes strRptCode first, so
                ' FuncGetRptCodeStatus receives RoutineRptCode then RptCode, and the empty test
                ' checks RptCode.
                strRoutineRptCode = Ds.Tables("FRW_tSchldRpts").Rows(0)("RptCode")
                strRptCode = Ds.Tables("FRW_tSchldRpts").Rows(0)("RoutineRptCode")

                ObjDB.FuncCreateConnection(IndxValue, ConStr)

                ObjDal.ScrXmlCaption = ScrXmlCaption
                ObjDal.ScrXmlSchema = ScrXmlSchema

                If ctrlname = "TXTRptCode" And Eventname = "TextChanged" Then

                    ReturnString = ObjDal.FuncGetRptCodeStatus(IndxValue, strRptCode, strRoutineRptCode, strerrmsg, StrLang)
                    If ReturnString(0) = "-1" Then
                        DsTemp = ObjtDll.FnXMLToDS(ReturnString(1), "")
                        ' Copies from row 0 of the status result into row 0 of the request's
                        ' parameter table, so both need at least one row.
                        Ds.Tables("FRW_tSchldRptsParams").Rows(0)("ParamName") = DsTemp.Tables(0).Rows(0)("ParamName")
                        Ds.Tables("FRW_tSchldRptsParams").Rows(0)("ParamVal") = DsTemp.Tables(0).Rows(0)("ParamVal")
                        Ds.Tables("FRW_tSchldRptsParams").Rows(0)("ParamTblName") = DsTemp.Tables(0).Rows(0)("ParamTblName")
                        ReturnString(0) = "-1"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    ElseIf Len(strRoutineRptCode) = 0 Then
                        ReturnString(0) = "-1"
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)

                    Else

                        ' No status exists for a non-empty code. The three parameter fields are
                        ' cleared, and "0" is returned with element 1 of the status call as the
                        ' message.
                        Ds.Tables("FRW_tSchldRptsParams").Rows(0)("ParamName") = ""
                        Ds.Tables("FRW_tSchldRptsParams").Rows(0)("ParamVal") = ""
                        Ds.Tables("FRW_tSchldRptsParams").Rows(0)("ParamTblName") = ""
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Ds, strerrmsg)
                    End If

                Else

                    ReturnString(0) = "-1"
                    ReturnString(1) = strxml

                End If

                Return ReturnString

            Catch ex As Exception
                Throw
            Finally
                ObjDB.FuncCloseConnection(IndxValue)
            End Try
        End Function

        ''' <summary>
        ''' Writes a new record from Detailds. When FnChkApprv does not return "0", it also records
        ''' the payload as a pending unauthorized entry. It runs under the UniqueId field, so
        ''' FnSetToDB must set the fields first. Failure is signalled by setting ErrorFlag to 1; the
        ''' function's own return value is never assigned.
        ''' </summary>
        Public Function FnInsert(ByVal strXml As String) As String
            Try
                Dim DeleteString(3) As String
                Dim rowId As String
                Dim StrRoutineRptCode As String
                Dim StrRptCode As String
                Dim strrptParamCd As String
                Dim ReturnString(2) As String
                Dim KeyField1 As String = "RoutineRptCode"
                Dim KeyField2 As String = "RptCode"
                Dim AuthId As String
                Dim ReturnStringAuth(2) As String
                Dim strStatus As String
                Dim StrIsHistory As String
                Dim ReturnStr(1) As String
                Dim DsInsert As DataSet

                ' Re-parses strXml into a local dataset and refills the shared HeaderCol; the data
                ' written below still comes from Detailds.
                objXMLMsg.FuncGetXMLString(strXml, HeaderCol, DsInsert, strerrmsg, _ScrXmlSchema)

                StrMnuId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
                StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
                StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
                StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
                StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
                rowId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")

                AuthId = Detailds.GetXml()

                ' The record payload is the FnDSToXML form of Detailds, which replaces the GetXml
                ' result just above.
                AuthId = ObjtDll.FnDSToXML(Detailds)

                StrRoutineRptCode = Detailds.Tables(0).Rows(0)(KeyField1)
                StrRptCode = Detailds.Tables(0).Rows(0)(KeyField2)
                strrptParamCd = StrRoutineRptCode & "|" & StrRptCode

                ' A "0" from FnChkApprv takes the history flag from FnIsHistory. Any other value
                ' forces history "N" and adds a pending unauthorized entry after the insert.
                DeleteString = objAuth.FnChkApprv(UniqueId, StrMnuId) '- Is Approve Needed?
                If DeleteString(0) = "0" Then
                    StrIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
                Else
                    StrIsHistory = "N"
                End If


                ReturnString = ObjDal.FnInsert(UniqueId, AuthId, StrScrId, StrIsHistory, StrCtdBy, StrCtdDt)

                ' Only a "0" from ObjDal.FnInsert raises ErrorFlag; any other status counts as
                ' written.
                If ReturnString(0) = "0" Then
                    ErrorFlag = 1
                Else
                    If DeleteString(0) <> "0" Then
                        ' Each of the three branches makes the same FnInsertUnAuth call. A result
                        ' other than "-1" only sets strStatus and does not touch ErrorFlag.
                        If _ParentMnuId <> "" Then
                            ReturnStringAuth = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId)
                            If ReturnStringAuth(0) = "0" Then

                                ReturnStringAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId, "", StrCtdBy, StrCtdDt, AuthId)
                                If ReturnStringAuth(0) <> "-1" Then
                                    strStatus = "0"
                                End If
                            Else
                                ReturnStringAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId, "", StrCtdBy, StrCtdDt, AuthId)
                                If ReturnStringAuth(0) <> "-1" Then
                                    strStatus = "0"
                                End If
                            End If
                        Else
                            ReturnStringAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId, "", StrCtdBy, StrCtdDt, AuthId)
                            If ReturnStringAuth(0) <> "-1" Then
                                strStatus = "0"
                            End If
                        End If
                    End If
                End If

                ReturnStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DsInsert, strerrmsg)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Updates the stored record from Detailds, using the field state set by FnSetToDB. When
        ''' FnChkApprv returns anything but "0", the payload is also kept as a pending entry, and
        ''' ObjDal.FnUpdate gets history "N" and last argument "Y". When FnChkApprv returns "0", the
        ''' history flag comes from FnIsHistory and the last argument is "N".
        ''' </summary>
        Public Function FnUpdate() As String

            Try

                Dim strRoutineRptCode As String
                Dim strRptCode As String
                Dim strrptParamCd As String
                Dim AuthId As String
                Dim ReturnString(3) As String
                Dim StrIsHistory As String
                Dim KeyField1 As String = "RoutineRptCode"
                Dim KeyField2 As String = "RptCode"
                Dim ReturnStringAuth() As String

                StrIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
                AuthId = ObjtDll.FnDSToXML(Detailds)
                strRoutineRptCode = Detailds.Tables(0).Rows(0)(KeyField1)
                strRptCode = Detailds.Tables(0).Rows(0)(KeyField2)
                strrptParamCd = strRoutineRptCode + "|" + strRptCode
                ReturnString = objAuth.FnChkApprv(UniqueId, StrMnuId)
                If ReturnString(0) <> "0" Then

                    ' A "0" means no pending entry exists yet, so one is inserted; otherwise the
                    ' existing pending entry is updated with the new payload.
                    ReturnStringAuth = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId)
                    If ReturnStringAuth(0) = "0" Then
                        objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId, "", StrCtdBy, StrCtdDt, AuthId)
                    Else
                        objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId, "", AuthId, StrCtdBy, StrCtdDt)
                    End If
                    StrIsHistory = "N"
                    ReturnString = ObjDal.FnUpdate(UniqueId, AuthId, StrScrId, StrIsHistory, StrCtdBy, StrCtdDt, Operation, "Y")
                Else

                    ReturnString = ObjDal.FnUpdate(UniqueId, AuthId, StrScrId, StrIsHistory, StrCtdBy, StrCtdDt, Operation, "N")
                End If
                ' Any status other than "-1" from ObjDal.FnUpdate sets ErrorFlag, which makes
                ' FnSetToDB roll back. The results of the unauthorized insert or update are not
                ' checked.
                If ReturnString(0) <> "-1" Then
                    ErrorFlag = 1
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Inserts strXml as a record via FnInsert, then deletes the draft identified by strPKID
        ''' under the same UniqueId. The draft delete runs even when FnInsert has set ErrorFlag.
        ''' </summary>
        Public Function FnDraftConfirm(ByVal strXml As String) As String

            FnInsert(strXml)
            objDrft.FnDeleteDraft(UniqueId, strPKID)


        End Function
        ''' <summary>
        ''' Replaces a draft. Any draft with the HDU_PK_ID from TBLCONTROLDEF is deleted, then
        ''' Detailds is inserted as the new draft under the menu, parameter code and branch. Neither
        ''' result is checked, so ErrorFlag stays 0 and FnSetToDB commits.
        ''' </summary>
        Public Function FnInsertDraft() As String

            Dim strSerialId As String
            Dim strRoutineRptCode As String
            Dim strRptCode As String
            Dim ReturnString(3) As String
            Dim KeyField1 As String = "RoutineRptCode"
            Dim KeyField2 As String = "RptCode"
            Dim strrptParamCd As String

            strSerialId = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strRoutineRptCode = Detailds.Tables(0).Rows(0)(KeyField1)

            strRptCode = Detailds.Tables(0).Rows(0)(KeyField2)

            strrptParamCd = strRoutineRptCode + "|" + strRptCode
            objDrft.FnDeleteDraft(UniqueId, strSerialId)
            ReturnString = objDrft.FnInsertDraft(UniqueId, StrMnuId, strrptParamCd, StrBrId, "", ObjtDll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)


        End Function
        ''' <summary>
        ''' GF reuses the delete-then-insert of FnInsertDraft rather than changing the draft in
        ''' place.
        ''' </summary>
        Public Function FnUpdateDraft() As String

            FnInsertDraft()

        End Function
        Public Function FnDraftUpdate() As String

            FnInsertDraft()


        End Function


        ''' <summary>
        ''' Rejects the pending change. It rewrites the main record from Detailds, removes the
        ''' pending entry and appends P004 or E001. ErrorFlag is not set, so FnSetToDB commits
        ''' whatever these calls wrote.
        ''' </summary>
        Public Function FnReject() As String
            Dim ReturnString(3) As String
            Dim StrHis As String
            Dim StrRoutineRptCode As String
            Dim StrRptCode As String
            Dim strrptParamCd As String

            StrRoutineRptCode = Detailds.Tables(0).Rows(0)("RoutineRptCode")
            StrRptCode = Detailds.Tables(0).Rows(0)("RptCode")
            strrptParamCd = StrRoutineRptCode + "|" + StrRptCode

            StrHis = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            ' The objAuth.FnReject result is overwritten by the next call, so only ObjDal.FnUpdate
            ' chooses the message. The pending entry is deleted whichever status came back.
            ReturnString = objAuth.FnReject(UniqueId, StrMnuId, strrptParamCd, StrBrId)
            ReturnString = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Detailds), StrScrId, StrHis, StrCtdBy, StrCtdDt, Operation, "N")
            objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId)

            If ReturnString(0) = "-1" Then
                StrMsgId = "P004"
            Else
                StrMsgId = "E001"
            End If

            ' The message text is read for "en-US" rather than StrLang.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")

        End Function

        ''' <summary>
        ''' Approves the pending change. For status "1" from objAuth.FnApprove, the approved payload
        ''' becomes the main record and the pending entry is removed. Other statuses only select a
        ''' message. ErrorFlag is never set here.
        ''' </summary>
        Public Function FnApprove() As String
            Dim ReturnString(3) As String
            Dim StrHis As String
            Dim KeyField1 As String = "RoutineRptCode"
            Dim KeyField2 As String = "RptCode"
            Dim StrRoutineRptCode As String
            Dim StrRptCode As String
            Dim strrptParamCd As String

            Try

                StrRoutineRptCode = Detailds.Tables(0).Rows(0)(KeyField1)
                StrRptCode = Detailds.Tables(0).Rows(0)(KeyField2)
                strrptParamCd = StrRoutineRptCode + "|" + StrRptCode

                StrHis = FnIsHistory(UniqueId, StrScrId, StrMnuId)
                ReturnString = objAuth.FnApprove(UniqueId, StrMnuId, strrptParamCd, StrBrId, StrCtdBy, StrCtdDt)
                ' Status "1" carries the approved payload. The first parse gives a wrapper table
                ' whose first cell holds the saved form XML; that XML replaces the shared Ds and
                ' is written through ObjDal.FnUpdate.
                If ReturnString(0) = "1" Then
                    Ds = ObjtDll.FnXMLToDS(ReturnString(1), "")
                    Ds = ObjtDll.FnXMLToDS(Ds.Tables(0).Rows(0)(0), "")
                    ReturnString = ObjDal.FnUpdate(UniqueId, ObjtDll.FnDSToXML(Ds), StrScrId, StrHis, StrCtdBy, StrCtdDt, Operation, "N")
                    objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strrptParamCd, StrBrId)

                    ' Only the ObjDal.FnUpdate status picks P003 or E014; the pending entry has
                    ' already been deleted either way.
                    If ReturnString(0) = "-1" Then
                        StrMsgId = "P003"
                    Else
                        StrMsgId = "E014"

                    End If

                Else
                    ' "2" maps to P003 with status "-1", "3" and "5" both map to P007, and "4"
                    ' maps to P008. Any other status leaves StrMsgId at the value set by an
                    ' earlier call on this instance.
                    If ReturnString(0) = "2" Then
                        StrMsgId = "P003"
                        ReturnString(0) = "-1"
                    ElseIf ReturnString(0) = "3" Then
                        StrMsgId = "P007"
                    ElseIf ReturnString(0) = "4" Then
                        StrMsgId = "P008"
                    ElseIf ReturnString(0) = "5" Then
                        StrMsgId = "P007"
                    End If
                End If

                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjtDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Adds a string column named ItmName to the first table and writes ItmVal into every row.
        ''' An empty ItmVal leaves the new column DBNull in all rows. A name that already exists
        ''' makes Columns.Add throw DuplicateNameException, which is rethrown. No return value is
        ''' assigned, so callers get Nothing.
        ''' </summary>
        Private Function FnAssignToDS(ByRef Ds As Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                Ds.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For indx As Integer = 0 To Ds.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        Ds.Tables(0).Rows(indx)(ItmName) = ItmVal.ToString
                    End If
                Next

            Catch ex As Exception
                Throw
            End Try

        End Function
    End Class
End Namespace
