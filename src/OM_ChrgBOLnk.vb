#Region "Imports"
Imports System.xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO

Partial Public Class OM_ChrgBOLnk

    '---------------------------------------------------------------------------
    '   Module :     Back Office
    '   Description: This class is defined to process all XML passed to the class in order insert,
    '                update and retrieve from the database.
    '----------------------------------------------------------------------------
#End Region

#Region "Variables Declarartion"
    ''' <summary>
    ''' Shared error envelope. Every FuncAppendMessage call adds a coded message to it, and each
    ''' reply is built with it. FnAppenMsgSet relies on its closing ERRMSG tag. None of the public
    ''' methods here reset it at entry, so on a reused instance the messages from an earlier call
    ''' are carried into the next reply.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"  'Error Message
    Private _ScrXmlSchema As String    'Holds the details of screen xml schema
    Private _ScrXmlCaption As String   'Holds the caption of the screen
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String     'Holds the Parent Screen Information while opens as tab page
    ''' <summary>
    ''' Holds the message code chosen by FnReject or FnApprove, which is then read from the resource
    ''' text in "en-US". Because it is a field, a path that assigns no code reuses the code left by
    ''' an earlier call.
    ''' </summary>
    Dim StrMsgId As String
#End Region
#Region "Declarartion"
    ''' <summary>
    ''' Holds the HDU_PK_ID of the FnSetToDB request. FnDraftConfirm uses it to delete the draft
    ''' after posting it.
    ''' </summary>
    Dim strPKID As String
    Dim StrMnuId As String
    Dim StrScrId As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Dim StrBrId As String
    ''' <summary>
    ''' Holds the operation tag of the FnSetToDB request. The helpers pass it on to the grid
    ''' validation and to objDAL.FnUpdate.
    ''' </summary>
    Dim Operation As String
    ''' <summary>
    ''' Connection and transaction key that FnSetToDB builds from screen id, user id and request
    ''' time stamp. FnInsert, FnUpdate, the draft helpers, FnReject and FnApprove all pass it on, so
    ''' they must run only after FnSetToDB has opened that key.
    ''' </summary>
    Dim UniqueId As String
    Dim ConStr As String
    Dim StrLang As String
    Dim XMLString As String
    ''' <summary>
    ''' Declared as a String but set to and compared with the numbers 0 and 1, which late conversion
    ''' turns into "0" and "1". The helpers only ever raise it to 1. FnSetToDB commits only while it
    ''' is still 0.
    ''' </summary>
    Dim ErrorFlag As String
    ''' <summary>
    ''' New String(2) {} gives three slots, 0 to 2. In this class slot 0 holds the status ("-1" for
    ''' success, "0" for failure) and slot 1 the reply XML. FnReject and FnApprove write "0" into
    ''' slot 0 directly.
    ''' </summary>
    Dim ReturnString() As String = New String(2) {}
    Dim ds As DataSet
    Dim dsobj As DataSet
    Dim dsRtn As DataSet
    ''' <summary>
    ''' Request DataSet parsed by FnSetToDB. The helpers read row 0 of its first table, taking
    ''' column 1 as the product id and column 3 as the version. They serialize the whole set as the
    ''' record XML.
    ''' </summary>
    Dim Detailds As New DataSet
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Header entity collection holding menu, user, branch, date, time, operation tag and language.
    ''' The parsing calls fill it from the request, and FnRtnEntColValue reads single entries from
    ''' it.
    ''' </summary>
    Dim HeaderCol() As Collection
    ''' <summary>
    ''' Reply of FnInitPage, and the fallback reply of FnFetchFrmDB for an operation tag it does not
    ''' handle.
    ''' </summary>
    Dim StrRet() As String = New String(2) {}
    Dim strTblName As String
    Dim strUnqID As String
    Dim strConn As String
    Dim strOPRTN As String
    Dim strLclRet() As String = New String(2) {}
    Dim Ret() As String = New String(2) {}
    Private _XMLSchema As String
    Dim dsOM As DataSet
    Dim strScrMVal As String
    Dim strPrdID As String


    ''' <summary>
    ''' The DAComCon objects open, commit, roll back and close connections by a string key. Each
    ''' call on a connection therefore has to pass the same key that opened it.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objDATxn As New DAComCon
    Dim ObjBL As New clsBL_ChrgBOLnk
    Dim ObjDB As New DAComCon
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objTxn As New DAComCon
    Dim objBConfg As New CBS_Config
    Dim objDAL As New SAM.DAL.clsDAL_ChrgBOLnk
    Dim objDrft As New DAL_Draft
    Dim objAuth As New TTUnAuthorized
    Dim objthedll As New StrManip
    Dim objuna As New TTUnAuthorized
#End Region
#Region "DATA ACESS ROUTINES"
#Region "Fields"

    ''' <summary>
    ''' Screen XML schema. Most parsing calls pass it to FuncGetXMLString. FnFetchFrmDB and
    ''' FnSetToDB copy it into ObjBL before calling it, and FnDeleteFrmDB and FnCallFrmUIEvent copy
    ''' it into objDAL.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Screen caption. It is copied into ObjBL by FnFetchFrmDB and FnSetToDB, and into objDAL by
    ''' FnCallFrmUIEvent.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
#End Region
#Region "Functions"
#Region "FnFetchFrmDB"
    ''' <summary>
    ''' Summary: Enables the user to view data in a particular screen.
    ''' </summary>
    ''' <param name="strXmlMsg">Input XML      </param>
    ''' <param name="blnAllowOverride">Overide  true 
    ''' </param>
    ''' <returns>String[]</returns>
    ''' <remarks>Details : This function enables the user to view data in a particular                           
    '''          screen. The following validations are done :
    '''          - If no records exist in the database for the given view criteria, the
    '''            corresponding error message is logged in the error string.                             </remarks>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As _
                      String, ByVal blnAllowOverride As Boolean) As _
                                        String()
        Dim dsMain As New DataSet
        Dim DS_HEADDetail As New DataSet
        Dim ds1 As DataSet
        Dim objTransData As DataSet
        Dim objBsy As New WELNONOGEN.clsWELNONOGEN

        ' Shadows the class field of the same name, so the "G" branch reads its draft through this
        ' local instance.
        Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objDl As New DAL_WELNONO.clsWELNONO
        Dim objDlGen As New DAL_WELNONO.clsWELNONO

        Dim Strconnectionstr As String
        Dim StrCnStr As String
        Dim StrSysDate As String
        Dim arrstropr() As String = New String(2) {}
        Dim strHDUPkID As String
        Dim StrTlrId As String
        Dim StrUsrId As String
        Dim StrUniqueId As String
        Dim StrRecPKID As String

        Dim StrHDUVal As String
        Dim StrBrId As String
        Dim StrUnqHdPk As String
        Dim strHDUStatusDraft() As String = New String(2) {}
        Dim StrDraftNum() As String = New String(2) {}
        Dim StrDraftXml() As String = New String(2) {}
        Dim StrRecStat() As String = New String(2) {}
        Dim StrHdUnauthXml() As String = New String(2) {}
        Dim StrHdsts() As String = New String(2) {}

        Try
            ' The first parse fills the entity collection and dsRtn. Only the operation tag is
            ' taken from it, and dsRtn is used only for the reply to an unhandled tag.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            objDATxn.FuncCreateConnection(strUnqID, Strconnectionstr)

            ' The same message is parsed again into HeaderCol and ds. The ds screen data is what
            ' the branches below edit and send back.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' Key of the header row. The "U" branch uses it to find the unauthorised copy, "H" to
            ' find the history, and "G" to find the draft.
            StrUnqHdPk = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Strconnectionstr = objBConfg.GetCnStr

            StrTlrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrUsrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrSysDate = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCnStr = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")


            ' Connection key made of menu id, user id and request time; for example "M1" + "U7" +
            ' "T9" gives "M1U7T9". The Finally block closes the connection with this same key.
            StrUniqueId = StrTlrId + StrUsrId + StrCnStr
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")


            ObjDB.FuncCreateConnection(StrUniqueId, Strconnectionstr)

            objAuth.FuncInitComp()
            ' Column 1 of the main table is the product id and column 3 the second key part.
            ' Joined with "|", they form the record key used by the unauthorised store; for
            ' example "P1" and "2" give "P1|2".
            strPrdID = ds.Tables("SAM_tChrgBOLnk").Rows(0).Item(1)
            strHDUPkID = ds.Tables("SAM_tChrgBOLnk").Rows(0).Item(3)
            StrRecPKID = strPrdID + "|" + strHDUPkID

            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            ' The tags handled here are N, M, U, V, H and G. Any other tag leaves the Select and
            ' returns StrRet.
            Select Case strOPRTN
                ''''''''''Normal''''''''''''"
                Case "N"
                    ' A "-1" from FngetPrd becomes a failed reply carrying FngetPrd's text as the
                    ' error. A "0" moves on to FnChkPrd, first with True and then with False, and
                    ' a "0" from either stops with its text. Worked example: FngetPrd "0", then
                    ' FnChkPrd(True) "-1", then FnChkPrd(False) "-1" returns the screen with the
                    ' status FnChkPrd(False) gave.
                    strHDUStatusDraft = ObjBL.FngetPrd(StrUniqueId, strPrdID, strHDUPkID, StrErrMsg, StrLang)
                    If strHDUStatusDraft(0) = "-1" Then
                        strHDUStatusDraft(0) = "0"
                        StrErrMsg = strHDUStatusDraft(1)
                        strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    ElseIf strHDUStatusDraft(0) = "0" Then
                        strHDUStatusDraft = ObjBL.FnChkPrd(StrUniqueId, strPrdID, strHDUPkID, StrErrMsg, StrLang, True)
                        If strHDUStatusDraft(0) = "0" Then
                            StrErrMsg = strHDUStatusDraft(1)
                            strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            strHDUStatusDraft = ObjBL.FnChkPrd(StrUniqueId, strPrdID, strHDUPkID, StrErrMsg, StrLang, False)
                            If strHDUStatusDraft(0) = "0" Then
                                StrErrMsg = strHDUStatusDraft(1)
                                strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                            Else
                                strHDUStatusDraft(1) = "-1"
                                strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                            End If
                        End If
                    End If
                    Return strHDUStatusDraft
                Case "M"
                    ' A "0" from FngetPrd ends the call with its message. Otherwise the
                    ' unauthorised store is asked first, so a pending edit is shown in place of
                    ' the live row.
                    strHDUStatusDraft = ObjBL.FngetPrd(StrUniqueId, strPrdID, strHDUPkID, StrErrMsg, StrLang)
                    If strHDUStatusDraft(0) = "0" Then
                        StrErrMsg = strHDUStatusDraft(1)
                        strHDUStatusDraft(0) = "0"
                        strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return strHDUStatusDraft
                    Else
                        strHDUStatusDraft = objAuth.FnFetchFrmUnAuth(StrUniqueId, StrTlrId, StrRecPKID, StrBrId)

                        ' Status "6" from FnFetchFrmUnAuth is answered with message P010 and the
                        ' request data. Any other status that is not "0" means a pending copy came
                        ' back in slot 1.
                        If strHDUStatusDraft(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", StrLang, "MSG"), "")
                            strHDUStatusDraft(1) = StrErrMsg
                            strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        ElseIf strHDUStatusDraft(0) <> "0" Then
                            ' A head status of "-1" carries SendToEdit, LstModBy and LstModDt.
                            ' These are copied into the header entries evRecModifiedStatus,
                            ' evModifiedBy and evModifiedDate.
                            StrHdsts = objDAL.FuncGetheadStatus(StrUniqueId, strPrdID, strHDUPkID, False)

                            If StrHdsts(0) = "-1" Then
                                DS_HEADDetail = objthedll.FnXMLToDS(StrHdsts(1), "")
                                objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DS_HEADDetail.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", DS_HEADDetail.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", DS_HEADDetail.Tables(0).Rows(0).Item("LstModDt"))

                                DS_HEADDetail = Nothing
                            End If
                            ' The unauthorised reply is XML whose first row holds the saved screen
                            ' XML in column XmlStr. It is therefore parsed twice to reach the
                            ' screen DataSet.
                            ds = objthedll.FnXMLToDS(strHDUStatusDraft(1), "")

                            ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                            objDl.FnReturnRecStatusEnt(StrUniqueId, StrLang, StrTlrId, StrRecPKID, HeaderCol, strOPRTN, StrBrId, "N", "N")

                            strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            ' No pending copy exists, so the live detail rows are read and merged
                            ' into the request screen.
                            StrHDUVal = objDAL.FnSelectChrgBO(StrUniqueId, strPrdID, strHDUPkID, False)

                            objTransData = New DataSet
                            ds1 = New DataSet
                            objTransData = New DataSet

                            objTransData = objthedll.FnXMLToDS(StrHDUVal, "")
                            ' A result with no tables falls to the else branch, which replies "0"
                            ' with message V017.
                            If objTransData.Tables.Count > 0 Then
                                Dim finalDS As New DataSet
                                finalDS.DataSetName = "DETAIL"
                                Dim dtA As New DataTable
                                Dim dtB As New DataTable
                                Dim dtC As New DataTable

                                ' Each table is copied because a DataTable can belong to only one
                                ' DataSet. Adding the originals from ds to finalDS would throw.
                                dtA = ds.Tables("SAM_tChrgBOLnk").Copy()
                                dtB = ds.Tables("TBLCONTROL").Copy()
                                dtC = ds.Tables("TBLCONTROLDEF").Copy()
                                Dim dttsk As DataTable = ds.Tables("TBLOMTASK").Copy
                                Dim dtSAM_tChargeEntity As DataTable = ds.Tables("SAM_tChargeEntity").Copy
                                finalDS.Tables.Add(dtA)
                                finalDS.Tables.Add(dtB)
                                finalDS.Tables.Add(dtC)
                                finalDS.Tables.Add(dttsk)
                                finalDS.Tables.Add(dtSAM_tChargeEntity)


                                Dim dtBB As New DataTable
                                ' The detail rows are renamed ITEMDET and serialized in attribute
                                ' format into TBLCONTROL.ChrgDetls_GrdXml. The whole grid
                                ' therefore travels as one string column of the screen data.
                                dtBB = objTransData.Tables(0).Copy
                                ds1.Tables.Add(dtBB)
                                ds1.Tables(0).TableName = "ITEMDET"
                                finalDS.Tables("TBLCONTROL").Rows(0).Item("ChrgDetls_GrdXml") = objthedll.FnXMLInAttrFrmt(ds1)

                                ' The record status entries are filled before the head status, so
                                ' the modified-by details from FuncGetheadStatus are written last.
                                objDl.FnReturnRecStatusEnt(StrUniqueId, StrLang, StrTlrId, StrRecPKID, HeaderCol, strOPRTN, StrBrId, "N", "N")
                                StrHdsts = objDAL.FuncGetheadStatus(StrUniqueId, strPrdID, strHDUPkID, False)
                                If StrHdsts(0) = "-1" Then
                                    DS_HEADDetail = objthedll.FnXMLToDS(StrHdsts(1), "")
                                    objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DS_HEADDetail.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", DS_HEADDetail.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", DS_HEADDetail.Tables(0).Rows(0).Item("LstModDt"))

                                End If
                                strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, finalDS, StrErrMsg)
                                ' The success status is set after the reply is built, replacing
                                ' the "0" that FnFetchFrmUnAuth left in slot 0.
                                strHDUStatusDraft(0) = "-1"
                                objTxn.FuncCloseConnection(StrUniqueId)
                                Return strHDUStatusDraft

                            Else
                                strHDUStatusDraft(0) = "0"

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", StrLang, "MSG"), "")
                                strHDUStatusDraft(1) = StrErrMsg

                                ' The error reply is built from the entity collection of the first
                                ' parse rather than from HeaderCol. Both come from the same
                                ' message.
                                strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            End If
                        End If
                        Return strHDUStatusDraft
                    End If
                Case "U"
                    ' The unauthorised copy is looked up by the header key and unwrapped through
                    ' its XmlStr column, as in the modify branch. Slot 0 keeps the status
                    ' FnGETUnAuth returned.
                    strHDUStatusDraft = objAuth.FnGETUnAuth(StrUniqueId, StrUnqHdPk)
                    ds = objthedll.FnXMLToDS(strHDUStatusDraft(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                    objDl.FnReturnRecStatusEnt(StrUniqueId, StrLang, StrTlrId, StrRecPKID, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return strHDUStatusDraft
                Case "V"
                    ' FnChkPrd must not return "0". FnViewSelChrgBOLnk then supplies the detail
                    ' rows, which are merged exactly as in the modify branch. Message P019 is used
                    ' when no table comes back.
                    strHDUStatusDraft = ObjBL.FnChkPrd(StrUniqueId, strPrdID, strHDUPkID, StrErrMsg, StrLang, True)
                    If strHDUStatusDraft(0) = "0" Then
                        StrErrMsg = strHDUStatusDraft(1)
                        strHDUStatusDraft(0) = "0"
                        strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return strHDUStatusDraft
                    Else
                        strHDUStatusDraft = ObjBL.FnChkPrd(StrUniqueId, strPrdID, strHDUPkID, StrErrMsg, StrLang, True)
                        If strHDUStatusDraft(0) = "0" Then
                            StrErrMsg = strHDUStatusDraft(1)
                            strHDUStatusDraft(0) = "0"
                            strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            StrHDUVal = objDAL.FnViewSelChrgBOLnk(StrUniqueId, strPrdID, StrErrMsg, StrLang, strHDUPkID, True)

                            '-- To Convert the String to XML.
                            objTransData = New DataSet
                            ds1 = New DataSet
                            objTransData = New DataSet

                            objTransData = objthedll.FnXMLToDS(StrHDUVal, "")
                            If objTransData.Tables.Count > 0 Then
                                Dim finalDS As New DataSet
                                finalDS.DataSetName = "DETAIL"
                                Dim dtA As New DataTable
                                Dim dtB As New DataTable
                                Dim dtC As New DataTable

                                dtA = ds.Tables("SAM_tChrgBOLnk").Copy()
                                dtB = ds.Tables("TBLCONTROL").Copy()
                                dtC = ds.Tables("TBLCONTROLDEF").Copy()
                                Dim dttsk As DataTable = ds.Tables("TBLOMTASK").Copy
                                Dim dtSAM_tChargeEntity As DataTable = ds.Tables("SAM_tChargeEntity").Copy
                                finalDS.Tables.Add(dtA)
                                finalDS.Tables.Add(dtB)
                                finalDS.Tables.Add(dtC)
                                finalDS.Tables.Add(dttsk)
                                finalDS.Tables.Add(dtSAM_tChargeEntity)


                                Dim dtBB As New DataTable
                                dtBB = objTransData.Tables(0).Copy
                                ds1.Tables.Add(dtBB)
                                ds1.Tables(0).TableName = "ITEMDET"
                                finalDS.Tables("TBLCONTROL").Rows(0).Item("ChrgDetls_GrdXml") = objthedll.FnXMLInAttrFrmt(ds1)

                                objDl.FnReturnRecStatusEnt(StrUniqueId, StrLang, StrTlrId, StrRecPKID, HeaderCol, strOPRTN, StrBrId, "N", "N")
                                ' Unlike FuncGetheadStatus, FnFetchRecStat reports success as "1".
                                ' The header entries are filled only on that code.
                                StrRecStat = objDAL.FnFetchRecStat(StrUniqueId, strPrdID, strHDUPkID)
                                If StrRecStat(0) = "1" Then
                                    DS_HEADDetail = objthedll.FnXMLToDS(StrRecStat(1), "")
                                    objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", DS_HEADDetail.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", DS_HEADDetail.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", DS_HEADDetail.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, finalDS, StrErrMsg)
                                strHDUStatusDraft(0) = "-1"
                                objTxn.FuncCloseConnection(StrUniqueId)
                                Return strHDUStatusDraft
                            Else
                                strHDUStatusDraft(0) = "0"

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"), "")
                                strHDUStatusDraft(1) = StrErrMsg

                                strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            End If
                        End If
                        Return strHDUStatusDraft
                    End If
                ' When FnSelect_H returns "-1", the history grid XML goes into
                ' TBLCONTROL.DataGrid_GrdXml. The reply is then rebuilt and status "-1" is
                ' returned either way; if the lookup did not return "-1", the grid is left as the
                ' request sent it.
                Case "H"
                    'For history screen
                    Dim dsSrc As New DataSet
                    Dim HDU_S() As String = New String(2) {}
                    HDU_S = objDAL.FnSelect_H(StrUniqueId, StrUnqHdPk)
                    If HDU_S(0) = "-1" Then
                        ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid_GrdXml") = HDU_S(1)
                        strHDUStatusDraft(0) = "-1"
                        strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                    objDl.FnReturnRecStatusEnt(StrUniqueId, StrLang, StrTlrId, StrRecPKID, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    strHDUStatusDraft(0) = "-1"
                    Return strHDUStatusDraft

                Case "G"
                    ' The draft's saved screen XML is unwrapped through XmlStr. HDU_PK_ID is then
                    ' set back to the requested key, so a later FnInsertDraft or FnDraftConfirm
                    ' deletes this same draft by it.
                    strHDUStatusDraft = objDrft.FnGetDraft(StrUniqueId, StrUnqHdPk)
                    ds = objthedll.FnXMLToDS(strHDUStatusDraft(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = StrUnqHdPk
                    strHDUStatusDraft(0) = "-1"
                    strHDUStatusDraft(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return strHDUStatusDraft
            End Select
            ' For an unhandled tag, StrRet(0) is not set here. It keeps whatever an earlier call
            ' on this instance left, or Nothing on a new instance.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet
        Catch
            Throw
        Finally
            ' Closes the ObjDB connection opened with StrUniqueId. If parsing failed before the
            ' key was built, the key passed here is Nothing.
            ObjDB.FuncCloseConnection(StrUniqueId)
        End Try

    End Function
#End Region
#Region "DELETE"
    ''' <summary>
    ''' Summary: Deletes data from the table
    ''' </summary>
    ''' <param name="strXmlMsg">Input  Xml  Message
    ''' </param>
    ''' <param name="blnAllowOverride">Overide = true
    ''' </param>
    ''' <returns> String[]
    ''' </returns>
    ''' <remarks> Details : It deletes the unauthorised records of the screen and, if that succeeds,
    '''         the record of the given product and version.
    ''' </remarks>

    Public Function FnDeleteFrmDB(ByVal strXmlMsg As _
                      String, ByVal blnAllowOverride As Boolean) As _
                                        String()
        Dim ColEntVar() As Collection
        Dim DS_HEADDetail As New DataSet
        ' Local instance that shadows the class field, so this method's connection and transaction
        ' live only here.
        Dim objTxn As New DAComCon
        Dim StrUnqId As String
        Dim StrAcctID As String
        Dim StrVrsnNum As String
        Dim StrCnStr As String
        Dim StrTlrId As String
        Dim StrSupId As String
        Dim StrLogDt As String
        Dim strPKID As String
        Dim StrBrId As String

        Dim StrUnqHdPk As String
        Dim StrConnStr As String

        Try
            Dim StrRtnVal() As String = New String(2) {}
            ' Table 0 of the parsed data is the main table, with the product id in column 1 and
            ' the version in column 3. They are joined as "product|version", for example "P1|2",
            ' to find the unauthorised records.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColEntVar, "evOprtnTag")

            StrTlrId = objBSyGen.FnRtnEntColValue(ColEntVar, "evMnuId")
            StrSupId = objBSyGen.FnRtnEntColValue(ColEntVar, "evUsrId")
            StrLogDt = objBSyGen.FnRtnEntColValue(ColEntVar, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(ColEntVar, "evBrId")
            StrCnStr = objBSyGen.FnRtnEntColValue(ColEntVar, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(ColEntVar, "evScrId")
            StrUnqId = StrTlrId + StrSupId + StrCnStr
            StrLang = objBSyGen.FnRtnEntColValue(ColEntVar, "evUsrBrwLang")


            strPrdID = ds.Tables(0).Rows(0).Item(1)
            StrVrsnNum = ds.Tables(0).Rows(0).Item(3)
            strPKID = strPrdID & "|" & StrVrsnNum
            ' The transaction is keyed by StrUnqId, the same key passed to FnDelUnAuthRecs and
            ' FnDelete. It is committed only when slot 0 ends as "-1".
            objTxn.FuncCreateConnection(StrUnqId, objBConfg.GetCnStr)
            objTxn.FuncBeginTransaction(StrUnqId, DAComCon.UdtTransactionLevel.ReadCommitted)

            objDAL.ScrXmlSchema = ScrXmlSchema

            ' The main row is deleted only after the unauthorised records are removed with "-1".
            ' Otherwise their message becomes the error and slot 0 is forced to "0", which leads
            ' to a rollback.
            StrRtnVal = objAuth.FnDelUnAuthRecs(StrUnqId, StrTlrId, strPKID, StrBrId)
            If StrRtnVal(0) = "-1" Then
                StrRtnVal = objDAL.FnDelete(StrUnqId, ds.Tables(0).Rows(0).Item(1), StrVrsnNum)
                ' Slot 0 from FnDelete chooses both the message (P002 or E001) and, further down,
                ' whether to commit or roll back.
                If StrRtnVal(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", _
                   objthedll.FNReadResource("P002", StrLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Process", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                End If
                StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColEntVar, ds, StrErrMsg)
            Else
                StrRtnVal(0) = "0"
                StrErrMsg = StrRtnVal(1)
                StrRtnVal(1) = objXMLMsg.FuncSetXMLString(ColEntVar, ds, StrErrMsg)
            End If
            If StrRtnVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(StrUnqId)
            Else
                objTxn.FuncRollbackTransaction(StrUnqId)
            End If

            Return StrRtnVal
        Catch ex As Exception
            ' Rolls back before rethrowing. The Finally block still closes the connection.
            objTxn.FuncRollbackTransaction(StrUnqId)
            Throw
        Finally

            objTxn.FuncCloseConnection(StrUnqId)
        End Try

    End Function
#End Region
#End Region
#End Region
#Region "Business Block"
#Region "Function"
#Region "FnSetToDB"
    ''' <summary>
    '''  Summary: Processes the operation of the screen: new, modify, draft confirmation,
    '''  draft save, reject or approve.
    ''' </summary>
    ''' <param name="strXmlMsg">input XMl</param>
    ''' <param name="blnAllowOverride">override</param>
    ''' <returns>String[]</returns>
    ''' <remarks>
    ''' Details : The changes are committed when no error occurred, otherwise they are rolled back.
    ''' </remarks>
    Public Function FnSetToDB(ByVal strXmlMsg As _
                      String, ByVal blnAllowOverride As Boolean) As _
                                        String()
        Dim StrPkVal As String
        Dim StrHdrPkVal As String
        Dim StrVrsno As String
        Try
            Dim ds_obj As New DataSet

            StrRet(0) = "-1"


            StrHdrPkVal = "-1"
            ' Reset on every call, because the helpers only raise it to 1 and the field lives as
            ' long as the instance.
            ErrorFlag = 0
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrPkVal = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' The product id and version come from columns 1 and 3 of the first table. HDU_PK_ID
            ' identifies the draft that GC, NF and GF work on.
            strPrdID = Detailds.Tables(0).Rows(0).Item(1)
            StrVrsno = Detailds.Tables(0).Rows(0).Item(3)
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' Key such as "S1" + "U7" + "T9" giving "S1U7T9". It starts with the screen id, unlike
            ' the menu-based key in FnFetchFrmDB.
            UniqueId = StrScrId + StrCtdBy + StrPkVal
            ConStr = objBConfg.GetCnStr
            ' The connection and transaction are opened before the Select because every helper
            ' works under UniqueId. The commit or rollback below depends only on ErrorFlag.
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId, DAComCon.UdtTransactionLevel.ReadCommitted)


            ' Default success status. NF, GF and a successful R or A leave it unchanged.
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case Operation
                ' FnChkPrd must return "-1" with True and then with False, then the grid
                ' validation must pass, and only then does FnInsert run. A status other than "0"
                ' or "-1" from FnChkPrd skips the insert with ErrorFlag still 0.
                Case "NC"
                    'Check the User Rights for New Add
                    'User Allowed or Not Allowed Condition Verfication
                    ReturnString = ObjBL.FnChkPrd(UniqueId, strPrdID, StrVrsno, StrErrMsg, StrLang, True)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                    ElseIf ReturnString(0) = "-1" Then
                        ReturnString = ObjBL.FnChkPrd(UniqueId, strPrdID, StrVrsno, StrErrMsg, StrLang, False)
                        If ReturnString(0) = "0" Then
                            ReturnString(0) = "0"
                            StrErrMsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        ElseIf ReturnString(0) = "-1" Then

                            'Grid and Control Validation
                            ReturnString = ObjBL.FnGridValidChrBOLnk(UniqueId, strPrdID, objthedll.FnDSToXML(Detailds), StrErrMsg, StrLang, Operation)
                            ' A validation failure returns at once, without commit or rollback.
                            ' The Finally block still closes the connection.
                            If ReturnString(0) = "0" Then
                                StrErrMsg = ReturnString(1)
                                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                                Return ReturnString
                            End If
                            FnInsert()
                            If ErrorFlag = 0 Then
                                ReturnString(0) = "-1"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                            Else
                                ReturnString(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                            End If

                        End If
                    End If
                ' FngetPrd must return "-1", then the grid validation must pass, and then FnUpdate
                ' runs. P001 is added on success and E001 when FnUpdate raised ErrorFlag.
                Case "MC"
                    'Check the User Rights for Mod Add
                    'User Allowed or Not Allowed Condition Verfication 
                    ReturnString = ObjBL.FngetPrd(UniqueId, strPrdID, StrVrsno, StrErrMsg, StrLang)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "-1" Then
                        ReturnString = ObjBL.FngetPrd(UniqueId, strPrdID, StrVrsno, StrErrMsg, StrLang)
                        If ReturnString(0) = "0" Then
                            ReturnString(0) = "0"
                            StrErrMsg = ReturnString(1)
                            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                            Return ReturnString
                        ElseIf ReturnString(0) = "-1" Then
                            'Grid and Control Validation
                            ReturnString = ObjBL.FnGridValidChrBOLnk(UniqueId, strPrdID, objthedll.FnDSToXML(Detailds), StrErrMsg, StrLang, Operation)
                            If ReturnString(0) = "0" Then
                                StrErrMsg = ReturnString(1)
                                ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                                Return ReturnString
                            End If

                            FnUpdate()
                            If ErrorFlag = 0 Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                                ReturnString(0) = "-1"
                            Else
                                ReturnString(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                            End If
                        End If
                    End If

                ' After the FnChkPrd(True) check, FnDraftConfirm posts the draft as a new record
                ' and removes the draft.
                Case "GC"
                    'Check the User Rights for Mod Add
                    ReturnString = ObjBL.FnChkPrd(UniqueId, strPrdID, StrVrsno, StrErrMsg, StrLang, True)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        StrErrMsg = ReturnString(1)
                        ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "-1" Then
                        FnDraftConfirm()
                        If ErrorFlag = 0 Then
                            ReturnString(0) = "-1"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                        Else
                            ReturnString(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                        End If
                    End If
                ' Draft save and draft update both replace the draft through FnInsertDraft. They
                ' leave ErrorFlag alone, and the P005 text is always read in "en-US".
                Case "NF"
                    FnInsertDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                Case "GF"
                    FnUpdateDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"), "")
                ' FnReject and FnApprove add their own message and set ErrorFlag and
                ' ReturnString(0) themselves.
                Case "R"
                    FnReject()
                Case "A"
                    FnApprove()
            End Select

            ' The transaction opened above is committed or rolled back by ErrorFlag alone.
            ' ReturnString(0) is not consulted here.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If

            ' The reply is built from the request data plus every message gathered during the
            ' call.
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)

            Return ReturnString
        Catch ex As Exception
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
#End Region
#Region "FnInitPage"
    ''' <summary>
    ''' Summary: Enables the user to view data in a particular screen.
    ''' </summary>
    ''' <param name="strXmlMsg">input XMl</param>
    ''' <param name="blnAllowOverride">override</param>
    ''' <returns>String[]</returns>
    Public Function FnInitPage(ByVal strXmlMsg As _
                           String, ByVal blnAllowOverride As Boolean) As _
                                             String()
        Try
            Dim objds As New DataSet
            ' The entity collection and screen data are parsed first. The user's branch id is then
            ' stamped into TBLCONTROL.OprBrID, and the screen is sent back with status "-1".
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(strXmlMsg, objds, ds, StrErrMsg)
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "FnRtnListItem"
    ''' <summary>
    ''' Summary : User Defined Function
    ''' </summary>
    ''' <param name="strPurpose">string</param>
    ''' <param name="strXml">string</param>
    ''' <returns>string</returns>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Dim strParaMen As New Collection
        Dim ColEntVar As New Collection
        Dim DataSet As New DataSet
        Try
            Return "-1"
        Catch

            Throw
        Finally
            DataSet = Nothing
        End Try
    End Function
#End Region
#Region "FnAppenMsgSet"
    ''' <summary>
    ''' Summary : User Defined Function
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, _
                                  ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try
            ' Add the Message Box Display Related Valued in error XML 
            If StrBtnType <> "" Then
                ' The closing tag is stripped, the message box settings are appended, and the tag
                ' is closed again. For example, "<ERRMSG></ERRMSG>" with "YN", "1" and "Save"
                ' becomes
                ' "<ERRMSG><MSGBOXSET><BTNTYPE>YN</BTNTYPE><DEFFOCUS>1</DEFFOCUS><DEFEVENT>Save</DEFEVENT></MSGBOXSET></ERRMSG>".
                ' Replace removes every closing tag, so the input should hold just one. An empty
                ' button type leaves StrXML unchanged.
                StrXML = Replace(StrXML, "</ERRMSG>", "")
                StrXML = StrXML & "<MSGBOXSET><BTNTYPE>" & StrBtnType & "</BTNTYPE><DEFFOCUS>" & StrDefFocus & _
                             "</DEFFOCUS><DEFEVENT>" & StrDefEvent & "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "FnFetchAppropDet"
    ''' <summary>
    ''' Summary : User Defined Function
    ''' </summary>
    ''' <returns>String</returns>
    Private Function FnFetchAppropDet() As String
        Try

            Dim ds As New DataSet
            Dim dsAppr As New DataSet
            Dim dsOM As New DataSet
            Dim dv As DataView
            Dim StrNewAppPnd As String
            Dim StrNewAppAbs As String
            Dim i As Integer
            'Fetch the Pending Approval and Actual Approval Details from Dataset
            'Pending Approval Xml string
            StrNewAppPnd = dsOM.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            'Actual approval XML string
            StrNewAppAbs = dsOM.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            'If pending Approval is blank in Draf Xml then create one here
            If StrNewAppPnd = "" Then
                StrNewAppPnd = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"
            End If
            'If the Actual approval is in Draf 
            If StrNewAppAbs <> "" Then
                'Convert XMl String to DataSet 
                dsAppr = objthedll.FnXMLToDS(StrNewAppAbs, "")
                'Create Dataview object 
                dv = New DataView(dsAppr.Tables(0))
                'srch in the actule approval Details whether the same appropriation is done earleir 
                'Search With Account, Prod id and branch
                dv.Table.DefaultView.RowFilter = "AcctID='" & dsOM.Tables(0).Rows(0).Item("AcctNo") & _
                                             "' and PrdID='" & dsOM.Tables(0).Rows(0).Item("PrdID") & _
                                             "' and BrID='" & dsOM.Tables(0).Rows(0).Item("BrID") & "'"
                'If the Dataset does not have the the appropriation then add the dtls
                If dv.Table.DefaultView.Count = 0 Then
                    'If StrNewAppAbs = "" then create new string else merge with the same 
                    If StrNewAppAbs = "" Then
                        StrNewAppAbs = StrNewAppAbs & objthedll.FnXMLInAttrFrmt(ds)
                    Else
                        Dim strapprevnew As String = objthedll.FnXMLInAttrFrmt(ds).Replace("<Apprptn>", "")
                        StrNewAppAbs = StrNewAppAbs.Replace("</Apprptn>", strapprevnew)
                    End If
                End If
            ElseIf ds.Tables.Count <> 0 Then
                ' If there is no actual approval Xml String in Draft then add onw for current Nrrative 
                If ds.Tables(0).Rows.Count <> 0 Then
                    StrNewAppAbs = objthedll.FnXMLInAttrFrmt(ds)
                End If
            End If
            'Assign the New strings to the DataSet
            dsOM.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = StrNewAppPnd
            dsOM.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrNewAppAbs
        Catch
            Throw
        End Try
    End Function
#End Region
#End Region
#End Region
#Region "FnAddTaskNew"
    'Call back Method so that application holds the dataset and One Class Ref is used by all the Objects
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As _
             Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As _
             Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        '----------------------------
        'Form is blank so Permanent Details will be always AddNew
        'Form is another folder so Permanent Details will be appended  
        'DS Check for New AddNew Condition must be after the Blank Folder.
        Try
            ' Index of the last row. With IsNewDataRow it moves one past the end and a row is
            ' appended, since Count <= Count then holds. Otherwise the last row is overwritten,
            ' which requires the table to already hold at least one row.
            Dim IntRowCnt As Int32 = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drTask As DataRow

            If IsNewDataRow Then
                IntRowCnt += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= IntRowCnt Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("CTLID") = CtlID
            ' An omitted Char argument defaults to ChrW(0), which equals Nothing. Each flag left
            ' out is therefore written as "" instead of a character.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("CLEARCTL") = ""
            End If
            ' For a String, both Nothing and "" compare equal to Nothing, so either one writes "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(IntRowCnt).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function


#End Region
#Region "FnAssignToDS"
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Adds a String column to the first table and fills it in row 0. A column name that is
            ' already present throws DuplicateNameException, and the table must hold at least one
            ' row.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "ParentXML"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' FnInsert checks whether this is empty to decide whether to look up the unauthorised store
    ''' before inserting.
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
#End Region
#Region "FnCallFrmUIEvent"
    'FnCallFrmUIEvent triggers when the particular event occured. 
    ''' <summary>
    '''   FnCallFrmUIEvent
    ''' </summary>
    ''' <param name="strXmlMsg">input XMl</param>
    ''' <param name="ctrlName">Control Name</param>
    ''' <param name="EventName">Event Name</param>
    ''' <param name="CtrlSpecValue">Control Spec Value</param>
    ''' <returns></returns>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Dim StrTempvalue As String = CtrlSpecValue
        Dim dsHead As New DataSet
        Dim StrMenuId As String
        Dim StrUsrId As String
        Dim StrLogDt As String
        Dim StrTime As String
        Dim StrCnStr As String
        Try
            Dim StrRet(2) As String
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr
            StrMenuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrUsrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrLogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrTime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrCnStr = StrMenuId + StrUsrId + StrTime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' Connection key made from menu id, user id and request time. The Finally block closes
            ' it with the same key.
            ObjDB.FuncCreateConnection(StrCnStr, strConn)
            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema
            ' Only a TextChanged event on TXTGLHeadId triggers a lookup. Any other event returns
            ' the incoming message unchanged with status "-1".
            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                ' The head is looked up by the typed value. If the lookup fails, an empty value is
                ' still accepted as success, so clearing the field is not an error. A non-empty
                ' value that is not found returns "0" with the lookup's message.
                StrRet = objDAL.FnGetHeadDetails(StrCnStr, StrTempvalue, StrErrMsg, StrLang)
                If StrRet(0) = "-1" Then
                    dsHead = objthedll.FnXMLToDS(StrRet(1), "")
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    If Len(StrTempvalue) = 0 Then
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = StrRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                End If
            Else
                StrRet(0) = "-1"
                StrRet(1) = strXmlMsg
            End If
            Return StrRet
        Catch
            Throw
        Finally
            ObjDB.FuncCloseConnection(StrCnStr)
        End Try
    End Function
#End Region
#Region "UserDefinedFunctions"
    Public Function FnInsert() As String
        Dim RtMsg() As String = New String(3) {}
        Dim dsXml As String
        Dim RtnMsg() As String = New String(2) {}
        Dim RtnMsg1() As String = New String(2) {}
        Dim HistoryStat As String
        Dim StrScrTblVal As String
        Dim StrUnAuthStat As String
        Try

            ' The whole request set is serialized once and reused for the main insert and for the
            ' unauthorised copy. The record key is "product|version" from columns 1 and 3, for
            ' example "P1|2".
            dsXml = objthedll.FnDSToXML(Detailds)
            StrScrTblVal = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3)
            '------------------------------------------------------------------------
            'Cheking Whether History table should be Updated or not
            '------------------------------------------------------------------------

            '-- Here we check whether approval is not needed. If so then we set the history status to "N"
            RtMsg = objAuth.FnChkApprv(UniqueId, StrMnuId)
            ' A "0" from FnChkApprv lets FnIsHistory decide the history status. Any other answer
            ' forces "N" and, after a successful main insert, also stores an unauthorised copy.
            If RtMsg(0) = "0" Then
                HistoryStat = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                HistoryStat = "N"
            End If
            '-- For Inserting record into the database
            RtnMsg = objDAL.FnInsert(UniqueId, dsXml, StrScrId, HistoryStat, StrCtdBy, StrCtdDt)
            ' A "0" from the main insert sets ErrorFlag and skips the unauthorised step.
            If RtnMsg(0) = "0" Then
                ErrorFlag = 1
            ElseIf RtMsg(0) <> "0" Then
                'If Not History Then Insert A Record into Unauthorised union Master ELseUpdate It
                If HistoryStat = "N" Then
                    '-- If previously updated. No it will not update into database. It has to verify whether the user is updating for the first time or                                      '-- the same user is updating again and again the same record. both should be treated as same.
                    If _ParentMnuId <> "" Then
                        RtnMsg1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId)
                        If RtnMsg1(0) = "0" Then
                            RtnMsg1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", StrCtdBy, StrCtdDt, dsXml)
                            If RtnMsg1(0) <> "-1" Then
                                StrUnAuthStat = "0"
                            End If
                        Else
                            RtnMsg1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", StrCtdBy, StrCtdDt, dsXml)
                            If RtnMsg1(0) <> "-1" Then
                                StrUnAuthStat = "0"
                            End If
                        End If
                    Else
                        RtnMsg1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", StrCtdBy, StrCtdDt, dsXml)
                        If RtnMsg1(0) <> "-1" Then
                            StrUnAuthStat = "0"
                        End If
                    End If
                End If
            End If
            ' StrUnAuthStat stays Nothing unless FnInsertUnAuth answered something other than
            ' "-1", which marks the whole request as failed.
            If StrUnAuthStat = "0" Then
                ErrorFlag = 1
            End If
            '--------------------------------------------------------------------------
        Catch
            Throw
        End Try
    End Function

    Public Function FnUpdate() As String
        Dim RtnMsg() As String = New String(3) {}
        Dim HistoryStat As String
        Dim dsXml As String
        Dim StrScrTblVal As String
        Dim RtnMsg1() As String

        Try
            '---------------------
            'Decision is taken on the updation of record 
            'cases 1.If it is normal screen then validate the key fields and insert 
            'history and update primary table ,insert or update unauthorised table accordingly
            'key fields not changed is also taken care off   
            'cases 2:If it is Master Screen then if approval is set no then flow1 is followed but with approval 
            'flow is to be maked for each key component which is committed .also next of which is changed 
            'for remove it also has flow .but first full validations are to be done for rest 
            'of data fields which are to be committed  
            '------------------
            'Getting History Status
            HistoryStat = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            '--- NOW Update the Reord in  Primary Table
            dsXml = objthedll.FnDSToXML(Detailds)
            ' Record key "product|version", for example "P1|2", used for every call to the
            ' unauthorised store below.
            StrScrTblVal = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3)

            'Checking for Approval Needed"
            RtnMsg = objAuth.FnChkApprv(UniqueId, StrMnuId)
            ' With approval needed, the unauthorised copy is inserted, or updated if one already
            ' exists. History is forced to "N", and the main update gets "Y" as its last argument.
            ' Without approval, the copy is handled the same way, but history comes from
            ' FnIsHistory and the last argument is "N".
            If RtnMsg(0) <> "0" Then
                'If Approval Set Then Insert a record in UnAuthorize  as History is false at this state
                RtnMsg1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId)
                If RtnMsg1(0) = "0" Then
                    RtnMsg1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", StrCtdBy, StrCtdDt, dsXml)
                Else
                    RtnMsg1 = objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", dsXml, StrCtdBy, StrCtdDt)
                End If
                HistoryStat = "N"
                RtnMsg = objDAL.FnUpdate(UniqueId, dsXml, StrScrId, HistoryStat, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                RtnMsg1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId)
                If RtnMsg1(0) = "0" Then
                    RtnMsg1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", StrCtdBy, StrCtdDt, dsXml)
                Else
                    RtnMsg1 = objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId, "", dsXml, StrCtdBy, StrCtdDt)
                End If
                RtnMsg = objDAL.FnUpdate(UniqueId, dsXml, StrScrId, HistoryStat, StrCtdBy, StrCtdDt, Operation, "N")
            End If
            ' Both the unauthorised write and the main update must return "-1". Any other value
            ' from either sets ErrorFlag.
            If RtnMsg1(0) <> "-1" Or RtnMsg(0) <> "-1" Then
                ErrorFlag = 1
            End If
            '---------------------------------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Posts the request as a new record through FnInsert, then deletes the draft by strPKID, the
    ''' HDU_PK_ID set in FnSetToDB. The draft delete runs whatever ErrorFlag FnInsert left, and
    ''' FnSetToDB commits or rolls back afterwards.
    ''' </summary>
    Public Function FnDraftConfirm() As String
        Dim StrPrimKey As String
        '---------------------------------------
        FnInsert()
        objDrft.FnDeleteDraft(UniqueId, strPKID)
    End Function
    ''' <summary>
    ''' Any older draft under HDU_PK_ID is deleted before the new draft is stored under
    ''' "product|version", so repeated saves keep a single draft. The insert result is not checked,
    ''' and ErrorFlag is not changed.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim StrPrimKey As String
        Dim RtnMsg() As String = New String(3) {}
        Dim Updtime As String
        StrPrimKey = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Updtime = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3)
        objDrft.FnDeleteDraft(UniqueId, StrPrimKey)
        RtnMsg = objDrft.FnInsertDraft(UniqueId, StrMnuId, Updtime, StrBrId, "", objthedll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)

    End Function
    ''' <summary>
    ''' A draft update is a full replace through FnInsertDraft.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        FnInsertDraft()
    End Function
    Public Function FnDraftUpdate() As String
        FnInsertDraft()
    End Function
    Public Function FnReject() As String
        Dim RtMsg() As String = New String(3) {}
        Dim RtMsg1() As String
        Dim HistoryStat As String
        Dim StrScrTblVal As String

        ' The pending copy is rejected, the request data is written to the main table with "N",
        ' and the pending copy is removed. Success needs both FnReject and FnUpdate to return
        ' "-1". The FnDeleteUnAuth result is not checked, and the message text is read in "en-US".
        StrScrTblVal = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3)
        HistoryStat = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        RtMsg1 = objAuth.FnReject(UniqueId, StrMnuId, StrScrTblVal, StrBrId)
        RtMsg = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, HistoryStat, StrCtdBy, StrCtdDt, Operation, "N")
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrScrTblVal, StrBrId)
        If RtMsg(0) = "-1" And RtMsg1(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
            ErrorFlag = 1
            ReturnString(0) = "0"
        End If
        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
    End Function
    Public Function FnApprove() As String
        Dim RtMsg() As String = New String(3) {}
        Dim HistStat As String
        Dim StrTblValue1 As String
        Try
            StrTblValue1 = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3)
            HistStat = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            ' With status "1", the approved XML is unwrapped from the first column of its first
            ' row and written to the main table, and the pending copy is deleted. P003 is used if
            ' that update returns "-1", and E014 otherwise.
            RtMsg = objAuth.FnApprove(UniqueId, StrMnuId, StrTblValue1, StrBrId, StrCtdBy, StrCtdDt)
            If RtMsg(0) = "1" Then
                ds = objthedll.FnXMLToDS(RtMsg(1), "")
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                RtMsg = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, HistStat, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrTblValue1, StrBrId)
                If RtMsg(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            ElseIf RtMsg(0) = "2" Then
                ' Status "2" also gives P003 and counts as success by forcing slot 0 to "-1".
                StrMsgId = "P003"
                RtMsg(0) = "-1"
            ElseIf RtMsg(0) = "3" Then
                ' Status "3" or "5" gives P007, and "4" gives P008. Any other code keeps the
                ' StrMsgId left by an earlier call.
                StrMsgId = "P007"
            ElseIf RtMsg(0) = "4" Then
                StrMsgId = "P008"
            ElseIf RtMsg(0) = "5" Then
                StrMsgId = "P007"
            End If
            ' In the "1" case, RtMsg now holds FnUpdate's result, so a failed update fails the
            ' whole request and FnSetToDB rolls back.
            If RtMsg(0) <> "-1" Then
                ErrorFlag = 1
                ReturnString(0) = "0"
            End If
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
        Catch
            Throw
        End Try
    End Function
#End Region
End Class
