' Serves one screen's requests for a record keyed by branch, product and account, taking XML
' messages in and sending XML replies back. Each entry point parses the message into a header
' collection and a dataset and reads the operation tag from the header. It then sends the work to
' a business layer (ObjBL), a data layer (objDAL), an unauthorized-record store (objAuth) or a
' draft store (objDraft). FnSetToDB fills the class fields UniqueId, HeaderCol, Detailds, strPKID
' and ErrorFlag and opens a transaction; FnInsert, FnUpdate, FnReject, FnApprove and the draft
' helpers read those fields, so they depend on FnSetToDB having run first. Replies are string
' arrays: element 0 holds a status, where "-1" means success and "0" failure on most paths, and
' element 1 holds the reply XML.
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports BL_ReceiptNoModification
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Partial Public Class OM_ReceiptNoModification

#Region "Variable Declaration for Conversion"
    ''' <summary>
    ''' Starts as an empty ERRMSG element, and FuncAppendMessage adds messages to it. Nothing in
    ''' this class resets it, so messages from one call stay in it for later calls on the same
    ''' instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"   '***6
    '*****************************************LOCAL VARIABLES DECLARATION*****************************************************
    Dim _ScrXmlSchema As String                                      '***9
    Dim _ScrXmlCaption As String                                     '***9
    ''' <summary>
    ''' Read by FnInsert: when it is non-empty, FnInsert looks for an existing unauthorized entry
    ''' before adding one.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim StrMsgId As String
    ''' <summary>
    ''' Filled by FnSetToDB from TBLCONTROLDEF.HDU_PK_ID. FnDraftConfirm uses it to delete the draft
    ''' that was confirmed.
    ''' </summary>
    Dim strPKID As String
    Dim StrMnuId As String
    Dim StrScrId As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Dim StrBrId As String
    Dim Operation As String
    ''' <summary>
    ''' Connection and transaction key built by FnSetToDB. FnInsert, FnUpdate, FnReject, FnApprove
    ''' and the draft helpers pass it to every store they call, so their writes go through the
    ''' connection FnSetToDB opened.
    ''' </summary>
    Dim UniqueId As String
    Dim ConStr As String
    Dim StrLang As String
    Dim XMLString As String
    ''' <summary>
    ''' Write-failure flag shared between FnSetToDB and its helpers. Any non-zero value makes
    ''' FnSetToDB roll back instead of commit.
    ''' </summary>
    Dim ErrorFlag As String
    ''' <summary>
    ''' Reply array of FnSetToDB. FnReject and FnApprove also set element 0 to "0" when their update
    ''' fails.
    ''' </summary>
    Dim ReturnString(2) As String
    ''' <summary>
    ''' Detailds holds the body parsed by FnSetToDB, and the helpers build their XML and keys from
    ''' it. ds is replaced by several FnFetchFrmDB branches and by FnApprove.
    ''' </summary>
    Dim ds, dsobj, dsRtn As DataSet, Detailds As New DataSet
    ''' <summary>
    ''' Filled by the XML parser. HeaderCol is passed back with the dataset whenever a reply is
    ''' built, so changes made to it appear in the reply.
    ''' </summary>
    Dim ColnEntVar(), HeaderCol() As Collection '********17
    ''' <summary>
    ''' Element 0 is only set by FnInitPage. FnFetchFrmDB returns this array on its fall-through
    ''' path without setting element 0.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strTblName As String                             '***14
    ''' <summary>
    ''' Set only by FnRtnListItem, in the order user + menu + date-time. FnFetchFrmDB, FnSetToDB and
    ''' FnInitPage later pass whatever value it holds to objDATxn.FuncCreateConnection.
    ''' </summary>
    Dim strUnqID As String                               '***14
    Dim strConn As String                               '***14
    Dim strOPRTN As String                             '***17
    Dim strLclRet(2) As String                   '***22
    Dim Ret(2) As String                         '***20
    Dim _XMLSchema As String

    Dim dsOM As DataSet
    Dim strScrMVal As String
    Dim strUsrID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Business-layer checks used by FnFetchFrmDB. It gets the screen caption and schema before
    ''' each use.
    ''' </summary>
    Dim ObjBL As New BL_ReceiptNoModification
    ''' <summary>
    ''' Data-layer object shared by all methods. FnDeleteFrmDB and FnCallFrmUIEvent copy the schema
    ''' into it before calling it.
    ''' </summary>
    Dim objDAL As New DAL_ReceiptNoModification

    '*****************************************COMMON CLASS DECLARATION*****************************************************
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage          '***15            
    ''' <summary>
    ''' Kept apart from ObjDB. ObjDB holds the transaction in FnSetToDB and the connection in
    ''' FnFetchFrmDB and FnCallFrmUIEvent, while this object only opens the strUnqID connection.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon              '***12
    Private ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN                    '***12
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO                '***17
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config                '***15
    ''' <summary>
    ''' objAuth, objuna and objUnAuth are three separate instances of the same type. Only objAuth is
    ''' called in this class.
    ''' </summary>
    Private objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBLValdn As New clsDALBusnValidation
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
#End Region

    ''' <summary>
    ''' Must be set before an entry point is called, because each parse reads the backing field.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Read dispatcher, chosen by evOprtnTag. "M" loads the ARC account details. "N" validates the
    ''' key, then returns a pending unauthorized copy or the stored record. "U" returns a pending
    ''' entry by HDU_PK_ID. "V" validates the key and returns the stored record. "H" returns history
    ''' data. "G" returns a saved draft. The ObjDB connection opened under struniid2 is closed in
    ''' Finally on every path, including exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim objXMLDS As New DataSet                             '***15
        Dim DSDep As DataSet            '25-JUN-2005
        Dim strAcctID As String, strTDNo As String              '12-Oct-2006 "Include TDNo" Changes
        Dim strBrdPrdAcct As String 'Added for MFR--19-Aug-2005
        Dim objDALCbs As New DAL_WELNONO.clsWELNONO
        Dim objTEDL As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objDSBSy As New DataSet
        Dim objBSy As New WELNONO.WELNONOGEN.clsWELNONOGEN              '***8
        Dim StrValRet(2), strUnqID2 As String
        Dim RetStr(2) As String
        Dim strAuthStat As String, strUsrID As String, strLogDt As String, strBrID As String
        Dim strRD As String, strAppStat As String, struniid As String, strBrNm As String     '04-Feb-2007 Report Changes
        Dim RetStr2, strval2, strval1, strmnuid, strXMLVal, strZn, StrValRet2(2), struniid1, strFmNo As String         '04-Feb-2007 Report Changes
        Dim strCustID, strCustAcctNo As String    '01-May-2009
        Dim strDebErrDt As String   '07-Jun-2011
        Dim RetStr3(2) As String    '07-Jun-2011
        Dim strOMdl As String       '10-Jun-2011
        Dim strRcptNo, strDupRcptNo As String       '17-Apr-2015 START
        Dim RetStrRNo(2) As String
        Dim StrValRetRNo(2) As String               '17-Apr-2015 END
        'CONVERSAL VARIABLE DECLARATION
        Dim Fnum As String          '16-Apr-2007 StaffAcct Changes
        Dim strLclRet(2) As String                   '***22
        Dim Ret(2) As String                         '***20
        Dim VmgId As String, strSwift As String                   '***23
        Dim deci As String
        Dim strHostmsg As String
        Dim strConn As String
        Dim struniid2 As String

        Try
            ' First parse, into ColnEntVar and dsRtn. Only the "M" reply and the fall-through
            ' reply at the end use it.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Second parse of the same message, into HeaderCol and ds. The case branches read and
            ' replace these, so the two parses have to stay separate.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)       '***17
            ' Record id carried in the control table. "U", "H" and "G" use it to find the stored
            ' entry.
            struniid = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strConn = objBConfg.GetCnStr            '****14
            strmnuid = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUsrID = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            strBrID = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")   '02-Feb-2007
            strZn = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Connection key of menu + user + date-time. For example, "M10" + "USR1" + "T1" gives
            ' "M10USR1T1". The same key closes the connection in Finally.
            struniid2 = strmnuid & strUsrID & strZn '15-Jul-2011
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")      '***7
            ObjDB.FuncCreateConnection(struniid2, strConn)                 '01-Jul-2011 
            objAuth.FuncInitComp()

            ' Requires a DEP_tDupCertDetl table with at least one row. If it is missing, an
            ' exception is thrown before any case runs.
            Dim BrdID As String = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
            Dim PrdID As String = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
            Dim AcctID As String = ds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")

            Dim astrBrdPrdAcct(4) As String
            ' Builds the pipe-separated key. For example, BrID "01", PrdID "SB" and AcctID "1001"
            ' give "01|SB|1001", which is the key the unauthorized store is searched by.
            astrBrdPrdAcct(0) = BrdID : astrBrdPrdAcct(1) = "|" : astrBrdPrdAcct(2) = PrdID : astrBrdPrdAcct(3) = "|" : astrBrdPrdAcct(4) = AcctID
            strBrdPrdAcct = String.Concat(astrBrdPrdAcct)

            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            ' Tags not listed here, and an "M" whose ARC read does not return "-1", leave the
            ' Select and reach the reply built from dsRtn at the end.
            Select Case strOPRTN
                Case "M"
                    'Added for Fetching ARC Amount 09-Jun-2011()
                    RetStr3 = objDAL.FnGetARCAmt(struniid2, BrdID, PrdID, AcctID)

                    If RetStr3(0) = "-1" Then
                        Dim objXMLARC As DataSet = objthedll.FnXMLToDS(RetStr3(1))

                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") = objXMLARC.Tables(0).Rows(0).Item("BrID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") = objXMLARC.Tables(0).Rows(0).Item("PrdID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") = objXMLARC.Tables(0).Rows(0).Item("AcctID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertType") = objXMLARC.Tables(0).Rows(0).Item("CertType")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertIssDt") = objXMLARC.Tables(0).Rows(0).Item("CertIssDt")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("TXTold_micrno") = objXMLARC.Tables(0).Rows(0).Item("TXTold_micrno")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("TXTOLD_IFICCODE") = objXMLARC.Tables(0).Rows(0).Item("TXTOLD_IFICCODE")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("TXTOLD_BANKNAME") = objXMLARC.Tables(0).Rows(0).Item("TXTOLD_BANKNAME")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("TXTOLD_IFSCACCTID") = objXMLARC.Tables(0).Rows(0).Item("TXTOLD_IFSCACCTID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0).Item("TXTOLD_BRNAME") = objXMLARC.Tables(0).Rows(0).Item("TXTOLD_BRNAME")

                        ' This reply is built with ColnEntVar, not HeaderCol, because "M" works
                        ' from the first parse.
                        RetStr3(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        RetStr3(0) = "-1"
                        Return RetStr3
                    End If

                ' Checks run in a fixed order: branch, product, account, then the ARC list. The
                ' first one that returns "0" ends the call with that check's message as StrErrMsg.
                Case "N"

                    ' The fourth argument is the value to check, and the last argument (1, 2 or 3)
                    ' selects the check. Here the branch id is checked.
                    RetStr = ObjBL.FnChk_BrdPrdAcct(struniid2, BrdID, PrdID, BrdID, StrErrMsg, StrLang, 1)      '***18
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return RetStr
                    End If
                    RetStr = ObjBL.FnChk_BrdPrdAcct(struniid2, BrdID, PrdID, PrdID, StrErrMsg, StrLang, 2)
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return RetStr
                    End If
                    RetStr = ObjBL.FnChk_BrdPrdAcct(struniid2, BrdID, PrdID, AcctID, StrErrMsg, StrLang, 3)
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return RetStr
                    End If

                    RetStr = ObjBL.FnChkARCAcctID(struniid2, BrdID, PrdID, AcctID, StrErrMsg, StrLang, strOPRTN) ' added for ARC list--01-Dec-2006
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return RetStr
                    Else
                        ' Looks for a pending unauthorized entry under the branch|product|account
                        ' key.
                        RetStr = objAuth.FnFetchFrmUnAuth(struniid2, strmnuid, strBrdPrdAcct, strBrID)
                        ' Status "6" adds process message P009 and returns ds unchanged. The
                        ' caller receives "6" in element 0.
                        If RetStr(0) = "6" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", StrLang, "MSG"))
                            RetStr(1) = StrErrMsg
                            RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        ElseIf RetStr(0) <> "0" Then    ''if data has come for modification
                            StrValRet = objDAL.FuncGetHeadStatus(struniid2, BrdID, PrdID, AcctID, False)
                            If StrValRet(0) = "-1" Then
                                DSDep = objthedll.FnXMLToDS(StrValRet(1))
                                DSDep = Nothing
                            End If
                            ' The stored row has an XmlStr column that holds the screen XML saved
                            ' earlier, so the data is parsed twice to unwrap it. The status
                            ' returned is the one FnFetchFrmUnAuth gave.
                            ds = objthedll.FnXMLToDS(RetStr(1))
                            ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                            Call objTEDL.FnReturnRecStatusEnt(struniid2, StrLang, strmnuid, strBrdPrdAcct, HeaderCol, strOPRTN, strBrID, "N", "N")
                            RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Else
                            ' No pending entry: the stored record is read with the last argument
                            ' False. A hit is returned under the table name ARC_tFileDetl.
                            StrValRet = objDAL.FuncGetHeadStatus(struniid2, BrdID, PrdID, AcctID, False)
                            If StrValRet(0) = "-1" Then
                                objDSBSy = objTTDepr.FnXMLToDS(StrValRet(1))
                                objDSBSy.DataSetName = "DETAIL"
                                objDSBSy.Tables(0).TableName = "ARC_tFileDetl"
                                ' Copy is needed because a DataTable can belong to only one
                                ' DataSet. Adding ds's own table would throw.
                                Dim dscontrol As DataTable = ds.Tables("TBLCONTROLDEF").Copy()
                                objDSBSy.Tables.Add(dscontrol)
                                RetStr(0) = "-1"
                                RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, objDSBSy, StrErrMsg)
                            Else
                                ' Record not found: validation message V274 is returned with
                                ' status "0".
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V274", "VALIDATION", objthedll.FNReadResource("V274", StrLang, "MSG"))
                                RetStr(0) = "0"
                                RetStr(1) = StrErrMsg
                                RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                                Return RetStr
                            End If
                        End If
                    End If
                    Return RetStr

                Case "U"
                    ' The status from FnGETUnAuth is passed back unchanged. ds is replaced by the
                    ' unwrapped XmlStr content, as in "N".
                    RetStr = objAuth.FnGETUnAuth(struniid2, struniid)
                    ds = objthedll.FnXMLToDS(RetStr(1))
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    Call objTEDL.FnReturnRecStatusEnt(struniid2, StrLang, strmnuid, strBrdPrdAcct, HeaderCol, strOPRTN, strBrID, "N", "N")
                    RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return RetStr

                ' Runs the same checks as "N", but a failure does not return. RetStr is
                ' overwritten by the next check, so the status comes from the ARC check and the
                ' head-status read. StrErrMsg keeps the message of the last failing check.
                Case Is = "V"
                    RetStr = ObjBL.FnChk_BrdPrdAcct(struniid2, BrdID, PrdID, BrdID, StrErrMsg, StrLang, 1)      '***18
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                    RetStr = ObjBL.FnChk_BrdPrdAcct(struniid2, BrdID, PrdID, PrdID, StrErrMsg, StrLang, 2)
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                    RetStr = ObjBL.FnChk_BrdPrdAcct(struniid2, BrdID, PrdID, AcctID, StrErrMsg, StrLang, 3)
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If

                    RetStr = ObjBL.FnChkARCAcctID(struniid2, BrdID, PrdID, AcctID, StrErrMsg, StrLang, strOPRTN) ' added for ARC list--01-Dec-2006
                    If RetStr(0) = "0" Then
                        StrErrMsg = RetStr(1)
                        RetStr(0) = "0"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        ' The last argument here is True, where "N" passes False. A miss adds
                        ' process message P019 instead of V274.
                        StrValRet = objDAL.FuncGetHeadStatus(struniid2, BrdID, PrdID, AcctID, True)
                        If StrValRet(0) = "-1" Then
                            objDSBSy = objTTDepr.FnXMLToDS(StrValRet(1))
                            objDSBSy.DataSetName = "DETAIL"
                            objDSBSy.Tables(0).TableName = "ARC_tFileDetl"
                            Dim dscontrol As DataTable = ds.Tables("TBLCONTROLDEF").Copy()
                            objDSBSy.Tables.Add(dscontrol)
                            RetStr(0) = "-1"
                            RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, objDSBSy, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"))
                            RetStr(0) = "0"
                            RetStr(1) = StrErrMsg
                            RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If
                    End If
                    Return RetStr

                Case Is = "H"
                    Dim DSDetl As New DataSet
                    Dim DSDetl2 As New DataSet
                    Dim DSDetl3 As New DataTable
                    Dim StrValRet3(2) As String
                    ' Reads by HDU_PK_ID. If the result is not "-1", RetStr is returned with its
                    ' elements still unset, while FnReturnRecStatusEnt still runs.
                    StrValRet3 = objDAL.FnSelect_H(struniid2, struniid)
                    If StrValRet3(0) = "-1" Then
                        DSDetl2 = objthedll.FnXMLToDS(StrValRet3(1))

                        DSDetl3 = ds.Tables("TBLCONTROLDEF").Copy()
                        DSDetl2.Tables.Add(DSDetl3)

                        RetStr(0) = "-1"
                        RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, DSDetl2, StrErrMsg)
                    End If
                    Call objTEDL.FnReturnRecStatusEnt(struniid2, StrLang, strmnuid, strBrdPrdAcct, HeaderCol, strOPRTN, strBrID, "N", "N")
                    Return RetStr


                Case "G"
                    ' Draft rows wrap the screen XML in XmlStr, so the data is parsed twice, as in
                    ' "U".
                    RetStr = objDraft.FnGetDraft(struniid2, struniid)
                    ds = objthedll.FnXMLToDS(RetStr(1))
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    ' Writes the current id back into the draft's control row. A later NF, GF or
                    ' GC save reads HDU_PK_ID to find and delete this same draft.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = struniid
                    RetStr(0) = ("-1")
                    RetStr(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)

                    Return RetStr

            End Select

            ' Fall-through reply built from the first parse. StrRet(0) is not set in this method,
            ' so it holds whatever an earlier call on this instance left there, such as "-1" after
            ' FnInitPage.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(struniid2)
        End Try

    End Function
    ''' <summary>
    ''' Deletes the pending unauthorized entries for the key, then the record itself, in one
    ''' RepeatableRead transaction. The data-layer delete runs only when the unauthorized delete
    ''' returns "-1", and the commit happens only when that data-layer delete also returns "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim strAcctID As String, strTDNo As String       '12-Oct-2006 "Include TDNo" Changes
        Dim strBrdPrdAcct As String
        Dim dsXml As DataSet            '06-Nov-2006 Mode Of Oper.
        ' This local declaration hides the field of the same name, so this method uses its own
        ' connection object.
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objDS As New DataSet
        Dim ColnEntVar() As Collection
        Dim strConn As String
        Dim strUniqueId As String
        Try
            ' The header and body both come from ColnEntVar here, unlike FnFetchFrmDB, which reads
            ' the header from a second parse.
            Call objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim strMnuID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strUsrID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strBrID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            Dim strTZn As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")        '04-Jun-2011 Time Zone changes
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")                    '09-Aug-2012
            strUniqueId = strMnuID & strUsrID & strTZn    '28-Jun-2011
            StrLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")        '***5

            ' Takes branch, product and account by position: columns 1, 3 and 5 of the first
            ' table. A change in the schema's column order changes the key.
            Dim BrdID As String = ds.Tables(0).Rows(0).Item(1)
            Dim PrdID As String = ds.Tables(0).Rows(0).Item(3)
            Dim AcctID As String = ds.Tables(0).Rows(0).Item(5)

            Dim abrdprdacct(4) As String
            abrdprdacct(0) = BrdID : abrdprdacct(1) = "|" : abrdprdacct(2) = PrdID : abrdprdacct(3) = "|" : abrdprdacct(4) = AcctID
            strBrdPrdAcct = String.Concat(abrdprdacct)

            ' Connection key of menu + user + date-time, the same layout FnFetchFrmDB uses.
            objDATxn.FuncCreateConnection(strUniqueId, objBConfg.GetCnStr)
            objDATxn.FuncBeginTransaction(strUniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)

            objDAL.ScrXmlSchema = ScrXmlSchema

            Dim RetStr(2) As String
            RetStr = objAuth.FnDelUnAuthRecs(strUniqueId, strMnuID, strBrdPrdAcct, strBrID)
            If RetStr(0) = "-1" Then
                RetStr = objDAL.FnDelete(strUniqueId, BrdID, PrdID, AcctID)
                If RetStr(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang, "MSG"))
                End If
                ' The reply is built whatever FnDelete returned. Message P002 is only added when
                ' FnDelete returns "-1".
                RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Else
                RetStr(0) = "0"
                ' The unauthorized store's element 1 becomes the message, and the status is forced
                ' to "0", so the transaction rolls back.
                StrErrMsg = RetStr(1)
                RetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If

            If RetStr(0) = "-1" Then
                objDATxn.FuncCommitTransaction(strUniqueId)
            Else
                objDATxn.FuncRollbackTransaction(strUniqueId)
            End If
            Return RetStr

        Catch ex As Exception
            ' Rolls back before rethrowing, so a partial delete is not kept. Finally then closes
            ' the connection.
            objDATxn.FuncRollbackTransaction(strUniqueId)         '01-May-2011
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUniqueId)      '01-May-2011
        End Try
    End Function

    ''' <summary>
    ''' Save dispatcher, chosen by evOprtnTag. "NC", "MC" and "GC" write the record, "NF" and "GF"
    ''' save a draft, and "R" and "A" reject or approve a pending entry. All writes share one
    ''' RepeatableRead transaction keyed by UniqueId, and ErrorFlag chooses commit or rollback after
    ''' the helper returns.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim ds As New DataSet
            StrRet(0) = "-1"
            Dim strRetVal As String = "-1"
            ' ErrorFlag is a String, so this stores "0", and the later ErrorFlag = 0 test converts
            ' it back to a number. FnInsert, FnUpdate, FnReject and FnApprove set it to 1 on a
            ' failed write, which makes the transaction roll back.
            ErrorFlag = 0
            ' Fills the fields HeaderCol and Detailds, which every helper called below reads.
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            'Getting The Value from the XML Message

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            Dim strTmz As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' Columns 1, 3 and 5 of the first table are taken as branch, product and account, the
            ' same positions FnDeleteFrmDB uses.
            Dim BrdID As String = Detailds.Tables(0).Rows(0).Item(1)
            Dim PrdID As String = Detailds.Tables(0).Rows(0).Item(3)
            Dim AcctID As String = Detailds.Tables(0).Rows(0).Item(5)

            Dim abrdprdacct(4) As String
            abrdprdacct(0) = BrdID : abrdprdacct(1) = "|" : abrdprdacct(2) = PrdID : abrdprdacct(3) = "|" : abrdprdacct(4) = AcctID
            Dim strBrdPrdAcct As String = String.Concat(abrdprdacct)

            ' Saved to strPKID so that FnDraftConfirm can delete the confirmed draft.
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The key here starts with the screen id, not the menu id used by fetch and delete.
            ' For example, "S5" + "USR1" + "T1" gives "S5USR1T1".
            UniqueId = StrScrId & StrCtdBy & strTmz
            ConStr = objBConfg.GetCnStr                  '02-Apr-2007
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' The transaction has to be open before the Select, because the helpers write through
            ' UniqueId.
            ObjDB.FuncBeginTransaction(UniqueId, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)        '05-Apr-2011

            ' ReturnString(0) is "-1" unless a failed write sets it to "0" and rolls back.
            ReturnString(0) = "-1"

            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            objDATxn.FuncCreateConnection(strUnqID, strConn)      '****14

            Select Case Operation
                ' After a successful insert, process message P006 is added. On failure, E001 is
                ' added and element 0 is set to "0".
                Case "NC" 'To Insert A Record After Confirmation
                    Call FnInsert()
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"))
                    Else
                        ReturnString(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"))
                    End If

                ' After a successful update, process message P001 is added.
                Case "MC"
                    Call FnUpdate()
                    If ErrorFlag = 0 Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"))
                        ReturnString(0) = "-1"
                    Else
                        ReturnString(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"))
                    End If

                ' Same messages as "NC". The draft is only deleted when the insert succeeds.
                Case "GC"
                    Call FnDraftConfirm()
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"))
                    Else
                        ReturnString(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"))
                    End If

                ' The P005 message text is read in "en-US", not in StrLang, and ErrorFlag is left
                ' unchanged.
                Case "NF"
                    Call FnInsertDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"))


                Case "GF"
                    Call FnUpdateDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"))

                ' FnReject and FnApprove add their own messages and set ReturnString(0)
                ' themselves.
                Case "R"
                    Call FnReject()

                Case "A"
                    Call FnApprove()

            End Select

            ' A failed write in "NC", "GC", "MC", "R" or "A" rolls back here. "NF" and "GF" commit
            ' whatever their helpers wrote, whatever status those helpers got back.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)      '05-Apr-2011
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)    '05-Apr-2011
            End If

            'Setting the Return XML String to String Array 
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)  '***17

            ' The caller receives the field array itself, so a later call on the same instance
            ' overwrites the elements it holds.
            Return ReturnString

        Catch ex As Exception
            ' Any exception rolls back all writes made in this call. Finally then closes the
            ' UniqueId connection.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)         '05-Apr-2011
        End Try

    End Function


    ''' <summary>
    ''' Prepares a new screen. It copies the user's branch from the header into the DEP_tDupCertDetl
    ''' row and into TBLCONTROL.OprBrID, then returns the parsed body with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim strXMLDoc As New DataSet
        Dim objXMLDS As DataSet
        Dim StrValRet(2) As String
        Try
            Call objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            Call objXMLMsg.FuncGetXMLString(strXmlMsg, strXMLDoc, ds, StrErrMsg)

            ' Needs DEP_tDupCertDetl and TBLCONTROL to each have a first row. Without one, an
            ' exception is thrown.
            dsobj.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            Dim strconn As String = objBConfg.GetCnStr            '****14
            objDATxn.FuncCreateConnection(strUnqID, strconn)
            Dim strMnuId As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strUsrID As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strZn As String = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")        '30-May-2011()
            Dim strUniqueId As String = strMnuId & strUsrID & strZn '28-Jun-2011

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

            Return StrRet

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML. The menu id and branch id are passed as parameter
    ''' values next to their parameter names.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Try
            Dim DataS As New DataSet
            Dim ColVar As New Collection
            Dim ColVar2 As New Collection
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, DataS, StrErrMsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")        '04-Jun-2011 Time Zone changes
            ' Overwrites the strUnqID field, which other methods later use as a connection key.
            ' The order here is user + menu + date-time.
            strUnqID = strUsrID & StrMnuId & strLogDt       '04-Jun-2011 Time Zone changes

            ' ColVar and ColVar2 are matched by position, so the values must be added in the same
            ' order as the names p_MnuID and p_BrID.
            ColVar.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            ColVar.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            ColVar2.Add("p_MnuID")
            ColVar2.Add("p_BrID")

            objDALBSy.FuncInitComp()        '04-Jun-2011
            DataS = objDALBSy.FnRtnListItem(strUnqID, strPurpose, ColVar, ColVar2)        '04-Jun-2011
            Dim strXMLMsg As String = objthedll.FnDSToXML(DataS)              '06-Nov-2006
            FnRtnListItem = strXMLMsg
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "    Set message in Message Node"
    ''' <summary>
    ''' Adds message-box settings to an ERRMSG string through the ByRef argument. Every
    ''' "&lt;/ERRMSG&gt;" is removed first. For example, "&lt;ERRMSG&gt;x&lt;/ERRMSG&gt;" with "YN",
    ''' "B1", "E1" becomes
    ''' "&lt;ERRMSG&gt;x&lt;MSGBOXSET&gt;&lt;BTNTYPE&gt;YN&lt;/BTNTYPE&gt;&lt;DEFFOCUS&gt;B1&lt;/DEFFOCUS&gt;&lt;DEFEVENT&gt;E1&lt;/DEFEVENT&gt;&lt;/MSGBOXSET&gt;&lt;/ERRMSG&gt;".
    ''' With an empty button type, the closing tag is not put back. Values are inserted without
    ''' escaping.
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try
            StrXML = Replace(StrXML, "</ERRMSG>", "")
            If StrBtnType <> "" Then
                StrXML = StrXML & "<MSGBOXSET><BTNTYPE>" & StrBtnType & "</BTNTYPE>" & _
                                "<DEFFOCUS>" & StrDefFocus & "</DEFFOCUS>" & _
                                "<DEFEVENT>" & StrDefEvent & "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Merges approval XML held in the PendingApp and ActualApp columns of TBLCONTROL. An empty
    ''' PendingApp gets a one-record skeleton. When ActualApp has no row for the account, product
    ''' and branch, the new approval rows are spliced in, and both strings are written back to
    ''' TBLCONTROL.
    ''' </summary>
    Private Function FnFetchAppropDet() As String

        Dim dv As DataView
        Dim derivedGLID As Integer
        Dim StrActualApp As String
        Dim StrPendingApp As String
        Try
            Dim dsOMApp As New DataSet
            Dim dsOMActual As New DataSet
            Dim dsDeb As New DataSet
            StrPendingApp = dsDeb.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            StrActualApp = dsDeb.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            If StrPendingApp = "" Then StrPendingApp = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"
            If StrActualApp <> "" Then
                dsOMActual = objthedll.FnXMLToDS(StrActualApp)    '' Converting Actual Approval String to dataset
                dv = New DataView(dsOMActual.Tables(0))
                dv.Table.DefaultView.RowFilter = "AcctID='" & dsDeb.Tables(0).Rows(0).Item("AcctNo") & "' and PrdID='" & dsDeb.Tables(0).Rows(0).Item("PrdID") & "' and BrID='" & dsDeb.Tables(0).Rows(0).Item("BrID") & "'"
                If dv.Table.DefaultView.Count = 0 Then
                    '''''''''''''''' added this part to modifying approval in reject case 16 oct 2015
                    If StrActualApp = "" Then
                        StrActualApp = StrActualApp & objthedll.FnXMLInAttrFrmt(dsOMApp)
                    Else
                        ' Splices the new rows in before the existing closing tag. If the actual
                        ' string is "<Apprptn><A/></Apprptn>" and the new XML is
                        ' "<Apprptn><B/></Apprptn>", vStr is "<B/></Apprptn>" and the result is
                        ' "<Apprptn><A/><B/></Apprptn>".
                        Dim vStr As String = objthedll.FnXMLInAttrFrmt(dsOMApp).Replace("<Apprptn>", "")
                        StrActualApp = StrActualApp.Replace("</Apprptn>", vStr)
                    End If

                End If
            Else
                If dsOMApp.Tables.Count <> 0 Then
                    If dsOMApp.Tables(0).Rows.Count <> 0 Then
                        StrActualApp = objthedll.FnXMLInAttrFrmt(dsOMApp)
                    End If
                End If
            End If
            dsDeb.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = StrPendingApp
            dsDeb.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActualApp
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Writes one control-behaviour row into TBLOMTASK. By default it overwrites the last row; with
    ''' IsNewDataRow it appends a row first. If the table is empty and IsNewDataRow is False, intRow
    ''' is -1 and the row access throws. Each flag left as Nothing is stored as "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

            Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dr As DataRow
            If IsNewDataRow Then
                ' With two existing rows, intRow goes from 1 to 2. Count (2) is then <= 2, so a
                ' third row is added and filled.
                intRow = intRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If


            dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID
            ' For a Char, Nothing is ChrW(0), so passing ChrW(0) is treated the same as omitting
            ' the flag.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
            End If

            ' In Visual Basic, an empty string compares equal to Nothing, so passing "" also
            ' stores "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it in the first row. It throws if the
    ''' column already exists, if there is no row, or if ItmVal is Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' FnInsert reads the backing field to choose how the unauthorized entry is written.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Handles UI events. Only TextChanged on TXTGLHeadId is processed, by looking up the head
    ''' details; any other control or event pair echoes the incoming message with status "-1". The
    ''' ObjDB connection is closed in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, _
                                    ByVal ctrlName As String, _
                                    ByVal EventName As String, _
                                    Optional ByVal CtrlSpecValue As String = "") As String()



        Dim DataS As New DataSet
        Dim CtrlVal As String = CtrlSpecValue
        Dim struniid2 As String
        Try
            Dim StrValRet(2), strUnqID2 As String
            Call objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)

            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")    '06-Nov-2006 Mode Of Oper.
            strConn = objBConfg.GetCnStr            '****14
            Dim strMnuId As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            Dim strUsrID As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            Dim strLogDt As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            Dim strZn As String = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Connection key of menu + user + date-time, the same key the Finally block closes.
            struniid2 = strMnuId & strUsrID & strZn '28-Jun-2011
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")        '***5

            ObjDB.FuncCreateConnection(struniid2, strConn)                 '24-May-2011 

            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema

            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                StrValRet = objDAL.FnGetHeadDetails(struniid2, CtrlVal, StrErrMsg, StrLang)   '***14
                If StrValRet(0) = "-1" Then
                    DataS = objthedll.FnXMLToDS(StrValRet(1))
                    StrValRet(0) = "-1"
                    StrValRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                ElseIf Len(CtrlVal) = 0 Then
                    StrValRet(0) = "-1"
                    StrValRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    ' Lookup failed for a non-empty value: the data layer's element 1 becomes the
                    ' message, and the status is "0".
                    StrValRet(0) = "0"
                    StrErrMsg = StrValRet(1)
                    StrValRet(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                End If
            Else
                StrValRet(0) = "-1"
                StrValRet(1) = strXmlMsg
            End If

            Return StrValRet
        Catch ex As Exception
            Throw
        Finally
            Call ObjDB.FuncCloseConnection(struniid2)      '24-May-2011
        End Try

    End Function

    ''' <summary>
    ''' Called by FnSetToDB for "NC" and by FnDraftConfirm. It inserts the record, then adds an
    ''' unauthorized entry under the branch|product|account key. Only the data-layer insert result
    ''' sets ErrorFlag; the result of the unauthorized write does not.
    ''' </summary>
    Public Function FnInsert() As String

        Dim StrValRet(3) As String
        Dim StrXMl As String
        Dim DSOMGRP(2) As String

        Dim Fnum As String
        Dim StrIsHistorical As String
        Dim StrValRet1(2) As String
        Try
            StrXMl = objthedll.FnDSToXML(Detailds)
            ' The key comes from columns 1, 3 and 5 of ARC_tFileDetl. FnUpdate and FnApprove take
            ' it by name from DEP_tDupCertDetl instead.
            Dim strKey As String = Detailds.Tables("ARC_tFileDetl").Rows(0).Item(1) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)

            ' When FnChkApprv returns "0", FnIsHistory decides whether a history copy is kept;
            ' otherwise "N" is used.
            StrValRet = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If StrValRet(0) = "0" Then
                StrIsHistorical = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                StrIsHistorical = "N"
            End If

            DSOMGRP = objDAL.FnInsert(UniqueId, StrXMl, StrScrId, StrIsHistorical, StrCtdBy, StrCtdDt)

            ' On status "0" the method exits before any unauthorized entry is written, and
            ' FnSetToDB rolls back.
            If DSOMGRP(0) = "0" Then
                ErrorFlag = 1
                Exit Function
            End If

            ' With no parent menu, the entry is added directly. With a parent menu, the existing
            ' entry is looked up first, and the insert runs in both outcomes.
            If _ParentMnuId = "" Then StrValRet1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strKey, StrBrId, "", StrCtdBy, StrCtdDt, StrXMl)

            If _ParentMnuId <> "" Then
                StrValRet1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strKey, StrBrId)
                If StrValRet1(0) = "0" Then
                    StrValRet1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strKey, StrBrId, "", StrCtdBy, StrCtdDt, StrXMl)
                    If StrValRet1(0) = "-1" Then
                        If StrValRet1(0) <> "-1" Then Fnum = "0"
                    Else
                        Fnum = "0"
                    End If
                Else
                    StrValRet1 = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strKey, StrBrId, "", StrCtdBy, StrCtdDt, StrXMl)
                    If StrValRet1(0) <> "-1" Then Fnum = "0"
                End If
            ElseIf StrValRet1(0) <> "-1" Then
                Fnum = "0"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Called for "MC". When FnChkApprv returns anything other than "0", the change is first staged
    ''' as an unauthorized entry and the record is updated with flag "Y" and no history. Otherwise
    ''' the record is updated directly with flag "N" and the FnIsHistory decision.
    ''' </summary>
    Public Function FnUpdate() As String
        Dim StrValRet(3) As String
        Dim StrXMl As String
        Dim StrIsHistorical As String
        Dim StrValRet1() As String

        Try
            StrIsHistorical = FnIsHistory(UniqueId, StrScrId, StrMnuId)  'Checks if Historical Records to be maintained or not
            StrXMl = objthedll.FnDSToXML(Detailds)
            Dim strKey As String = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            StrValRet = objAuth.FnChkApprv(UniqueId, StrMnuId)

            If StrValRet(0) <> "0" Then      '' If record value is found by default get the details
                StrValRet1 = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, strKey, StrBrId)

                ' Status "0" means no pending entry exists, so one is inserted; otherwise the
                ' existing one is updated with the new XML.
                If StrValRet1(0) = "0" Then
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, strKey, StrBrId, "", StrCtdBy, StrCtdDt, StrXMl)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, strKey, StrBrId, "", StrXMl, StrCtdBy, StrCtdDt)
                End If

                StrIsHistorical = "N"
                StrValRet = objDAL.FnUpdate(UniqueId, StrXMl, StrScrId, StrIsHistorical, StrCtdBy, StrCtdDt, Operation, "Y")
            Else
                StrValRet = objDAL.FnUpdate(UniqueId, StrXMl, StrScrId, StrIsHistorical, StrCtdBy, StrCtdDt, Operation, "N")
            End If
            ' Only the data-layer update status decides ErrorFlag; the results of the unauthorized
            ' insert or update are not checked.
            If StrValRet(0) <> "-1" Then ErrorFlag = 1

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Handles "GC": a draft being confirmed goes through the same insert path as "NC".
    ''' </summary>
    Public Function FnDraftConfirm() As String
        ' The insert runs before the draft is removed. If FnInsert fails and sets ErrorFlag, the
        ' draft whose id came from HDU_PK_ID is kept.
        Call FnInsert()
        If ErrorFlag = 0 Then objDraft.FnDeleteDraft(UniqueId, strPKID)
    End Function
    ''' <summary>
    ''' Replaces the draft by deleting the one with the current HDU_PK_ID and inserting the whole
    ''' body XML under the key. The key takes columns 1 and 3 of the first table and column 5 of
    ''' ARC_tFileDetl. Neither call's status reaches ErrorFlag, so FnSetToDB commits.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim StrValRet(3) As String
        Dim StruniId As String = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Dim strKey As String = Detailds.Tables(0).Rows(0).Item(1) + "|" + Detailds.Tables(0).Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)

        objDraft.FnDeleteDraft(UniqueId, StruniId)
        StrValRet = objDraft.FnInsertDraft(UniqueId, StrMnuId, strKey, StrBrId, "", objthedll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function
    ''' <summary>
    ''' "GF" and FnDraftUpdate both run the same delete-then-insert as "NF".
    ''' </summary>
    Public Function FnUpdateDraft() As String
        Call FnInsertDraft()
    End Function
    Public Function FnDraftUpdate() As String
        Call FnInsertDraft()
    End Function

    ''' <summary>
    ''' Called for "R", without a Try block. It rejects the pending entry, updates the record with
    ''' flag "R", then deletes the pending entry. Only the update status decides between P004 and
    ''' E001; E001 also sets ErrorFlag so FnSetToDB rolls back. The message text is read in "en-US".
    ''' </summary>
    Public Function FnReject() As String
        Dim StrValRet(3) As String
        Dim strstrKey As String = Detailds.Tables("ARC_tFileDetl").Rows(0).Item(1) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(3) + "|" + Detailds.Tables("ARC_tFileDetl").Rows(0).Item(5)
        Dim StrIsHistorical As String

        StrIsHistorical = FnIsHistory(UniqueId, StrScrId, StrMnuId)

        StrValRet = objAuth.FnReject(UniqueId, StrMnuId, strstrKey, StrBrId)
        StrValRet = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, StrIsHistorical, StrCtdBy, StrCtdDt, Operation, "R")
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strstrKey, StrBrId)

        If StrValRet(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
            ErrorFlag = 1
            ReturnString(0) = "0"
        End If

        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"))

    End Function

    ''' <summary>
    ''' Called for "A". objAuth.FnApprove returns a code. Code 1 applies the stored copy to the
    ''' record and removes the pending entry. Code 2 reports P003 without a write. Codes 3 and 5
    ''' report P007, and code 4 reports P008. Only code 1 can set ErrorFlag, when the update fails
    ''' with E014.
    ''' </summary>
    Public Function FnApprove() As String
        Dim StrValRet(3) As String
        Dim strstrKey As String
        Dim StrIsHistorical As String
        Try
            strstrKey = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") '19-Feb-2009 CustId#Seq changes
            StrIsHistorical = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrValRet = objAuth.FnApprove(UniqueId, StrMnuId, strstrKey, StrBrId, StrCtdBy, StrCtdDt)  '04-Jun-2011 Time Zone changes
            'Values returned in array StrValRet
            If StrValRet(0) = "1" Then
                'Here In the Xml from frw_TTUnAuthorized Unauth field contains the value
                ds = objthedll.FnXMLToDS(StrValRet(1))
                ' The pending row's first column holds the screen XML, so the data is parsed twice
                ' before being written through objDAL.FnUpdate with flag "N".
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                StrValRet = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, StrIsHistorical, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, strstrKey, StrBrId)

                If StrValRet(0) = "-1" Then
                    StrMsgId = "P003" 'Approved  Successfully
                Else
                    StrMsgId = "E014"
                    ErrorFlag = 1
                    ReturnString(0) = "0"
                End If
            ElseIf StrValRet(0) = "2" Then
                StrMsgId = "P003"
                ' Element 0 is changed to "-1" here, but only StrMsgId is used after this point.
                StrValRet(0) = "-1"
            ElseIf StrValRet(0) = "3" Then
                StrMsgId = "P007" 'Updated  Successfully
            ElseIf StrValRet(0) = "4" Then
                StrMsgId = "P008" 'Self Approval Not Allowed
            ElseIf StrValRet(0) = "5" Then
                StrMsgId = "P007" 'Updated  Successfully
            End If

            ' StrMsgId is a field, so a code outside 1–5 appends whatever message id an earlier
            ' call left in it.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"))

        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
