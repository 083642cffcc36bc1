#Region " Imports "

Imports System.Data
Imports System.Xml
Imports WELNONOFRW

#End Region

Partial Public Class OM_FMarking
    ''' <summary>
    ''' StrErrMsg starts as an empty ERRMSG element. FuncAppendMessage calls add to it, and every
    ''' FuncSetXMLString call puts it into the reply. Because it is a field, messages added during
    ''' one call stay in it for later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString parse with a schema argument and is copied
    ''' into ObjBL or objDAL before their calls, so set ScrXmlSchema before calling any public Fn
    ''' method.
    ''' </summary>
    Dim _ScrXmlSchema, _ScrXmlCaption As String
    Dim _ParentMnuId, _ParentScrId As String
    Dim _ParentXML As String
    ''' <summary>
    ''' FnSetToDB fills these fields: StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId, Operation,
    ''' UniqueId, StrLang and strPKID. The parameterless helpers FnInsert, FnUpdate, FnReject,
    ''' FnApprove and the draft helpers read them, so those helpers only have valid input after
    ''' FnSetToDB has set them. FnFetchFrmDB declares locals with several of the same names, so it
    ''' does not change these fields except StrScrId and StrLang.
    ''' </summary>
    Dim StrMsgId, strPKID, StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId, Operation, UniqueId, ConStr, StrLang As String
    ''' <summary>
    ''' ErrorFlag is declared as a String but is assigned 0 or 1 and compared with 0. These work
    ''' through Visual Basic's implicit conversion between "0"/"1" and the numbers.
    ''' </summary>
    Dim XMLString, ErrorFlag As String
    ''' <summary>
    ''' ReturnString is the reply array of FnSetToDB; FnReject also writes "0" into element 0. Dim
    ''' (2) gives indices 0 to 2, and only 0 and 1 are filled.
    ''' </summary>
    Dim ReturnString(2) As String
    ''' <summary>
    ''' The methods share ds. FnFetchFrmDB, FnDeleteFrmDB, FnInitPage, FnCallFrmUIEvent and
    ''' FnApprove each replace it, so its contents only hold for the call that last set it.
    ''' </summary>
    Private ds As DataSet
    Dim dsobj As DataSet
    ''' <summary>
    ''' FuncGetXMLString fills these arrays of Collection from the message header. FnRtnEntColValue
    ''' then reads single values from them by key, such as "evMnuId" or "evOprtnTag".
    ''' </summary>
    Private ColnEntVar(), HeaderCol() As Collection
    Dim dsRtn As DataSet
    ''' <summary>
    ''' FnSetToDB parses the incoming screen data into Detailds. The insert, update, draft, reject
    ''' and approve helpers read their key fields from its DEP_tDupCertDetl and TBLCONTROLDEF
    ''' tables.
    ''' </summary>
    Private Detailds As New DataSet
    ''' <summary>
    ''' FnInitPage returns StrRet, and so does the fallthrough path at the end of FnFetchFrmDB.
    ''' Because it is a field, elements not set in a call keep earlier values.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strTblName, strUnqID, strConn, strOPRTN As String
    Dim strLclRet(2) As String
    Dim Ret(2) As String
    Dim _XMLSchema As String
    Private dsOM As DataSet
    Dim strScrMVal, strUsrID, strLogDt As String
    ''' <summary>
    ''' ObjBL and objDAL are created once per instance and receive ScrXmlCaption/ScrXmlSchema just
    ''' before the methods below call them.
    ''' </summary>
    Private ObjBL As New BL_FMarking
    Private objDAL As New DAL_FMarking
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' ObjDB owns the connection and transaction keyed by UniqueId in FnFetchFrmDB, FnSetToDB and
    ''' FnCallFrmUIEvent. Each of those methods closes it in its Finally block.
    ''' </summary>
    Private ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBLValdn As New clsDALBusnValidation

    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' The schema text for parsing request XML. It is forwarded to ObjBL and objDAL and must be set
    ''' before any Fn method runs.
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
    ''' The caption text forwarded to ObjBL and objDAL before their calls. This class does not read
    ''' it for anything else.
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
    ''' Builds the reply for a fetch request. The message is parsed twice: into ColnEntVar/dsRtn,
    ''' and into HeaderCol/ds, which every branch edits. A connection keyed by menu id, user id and
    ''' date-time is opened, then the method branches on the evOprtnTag value. Element 0 of the
    ''' returned array is "-1" for a reply that carries data and "0" for a failed check; element 1
    ''' is the reply XML with StrErrMsg inside. blnAllowOverride is not read.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim strPkVal, RecDeleted As String
        Dim HoldXML, Holdxml1 As String
        Dim objBSy As New DAL_WELNONO.clsWELNONO
        Dim objclsBSy As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim ObjMainXMLStr, strUnAuthXML1, strUnAuthXML, strAuthXML As String
        Dim StrRetSts(2), StrOprTyp, strAcctID, strPrdInfo, strErr, StrLnksRet(2) As String
        Dim ObjMainXMLDS, strUnAuthDS, ChkStatusDS, ChkCodeDS As DataSet
        Dim StrArrUnAuth(2), StrArrAuth(2), StrArrNodes(2), SingAut(2), DupVal(2), StrArrFetRecUnAuth(2), strOpStatus, StrApprStatus, StrCertType, objBRegValid(2), DAOPStatus(2), StrUnqFlg As String
        Dim StrPrdInfo1, StrToDate, UniqueCtrlID, StrArrPreserveCtrls(2), StrOPMode, strArrTblnames(2), strArrCreLinks(2) As String
        Dim dsStatus As New DataSet
        Dim objTempDS As DataSet
        Dim StrArrRetData(2), strArrLnks(2), strArrPreCtrls(2) As String
        Dim StrArrPrdAcctValues(2), powerCode, strError, strLoanNo As String
        Dim ObjLnkXML As New DAL_WELNONO.clsWELNONO
        Dim LnkDs, ArcFileDS, UnAuthDs, DSTempCopy, TempchkDS As DataSet
        Dim DateString, StrArrftCapt(2), StrSubName As String
        Dim LogDt As String
        Dim UnqID As String
        Dim RetString(2) As String
        Dim StrRetApprReq(2) As String
        Dim DrafStatus As String
        Dim StrSSOXML(2) As String
        Dim ChkNRIDS As DataSet
        Dim dtShdTbl As DataTable
        Dim UniqueId, ConStr, StrMnuId, StrCtdBy, StrCtdDt, StrBrId As String
        Try
            ' strOPRTN and the fallthrough reply at the end both come from this first parse. The
            ' second parse supplies HeaderCol and ds for the branch replies.
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            objDATxn.FuncCreateConnection(strUnqID, ConStr)
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            ' HDU_PK_ID from the first TBLCONTROLDEF row is the record key that the U, H and G
            ' branches use for their lookups. The row must exist or this line throws.
            strPkVal = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ConStr = objBConfg.GetCnStr()
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            LogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' The key is menu id, then user id, then date-time. For example, "M10", "U7" and "T1"
            ' give "M10U7T1". It keys the ObjDB connection opened next, is passed to every data
            ' call in this method, and is used by the Finally block to close that connection.
            UniqueId = StrMnuId & StrCtdBy & LogDt
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            objAuth.FuncInitComp()
            Dim P_BrID, P_PrdID, P_AcctID, P_CertType As String
            P_BrID = ds.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
            P_PrdID = ds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
            P_AcctID = ds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")
            P_CertType = ds.Tables("DEP_tDupCertDetl").Rows(0)("CertType")
            ' When AcctID is empty, CertType takes its place, so the key built next still has
            ' three parts. For example, BrID "01", PrdID "FD", AcctID "" and CertType "C1" give
            ' "01|FD|C1". FnDeleteFrmDB, FnSetToDB and the helpers repeat this substitution so
            ' they all build the same key.
            If P_AcctID = "" Then
                P_AcctID = P_CertType
            End If

            StrUnqFlg = P_BrID & "|" & P_PrdID & "|" & P_AcctID
            ' ObjBL needs the caption and schema before FnChk_BrdPrdAcct and FnChkARCAcctID are
            ' called in the N and V branches.
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema

            Select Case strOPRTN
                Case "M"    'MODIFY 
                    ' Case M: fetch the stored values for the four key fields. When the result is
                    ' "-1", each listed column of the returned first row is copied over the
                    ' request row and the reply is returned. For any other result nothing is
                    ' returned here, so control drops to the generic reply after End Select.
                    StrArrRetData = objDAL.FnGetARCAmt(UniqueId, P_BrID, P_PrdID, P_AcctID, P_CertType)
                    If StrArrRetData(0) = "-1" Then
                        ' The returned XML must yield a first table with at least one row, and
                        ' every column named below must exist in both tables. A missing one
                        ' throws, and the Catch rethrows it.
                        Dim DSARCTBL As DataSet = objthedll.FnXMLToDS(StrArrRetData(1))
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("BrID") = DSARCTBL.Tables(0).Rows(0)("BrID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("PrdID") = DSARCTBL.Tables(0).Rows(0)("PrdID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("AcctID") = DSARCTBL.Tables(0).Rows(0)("AcctID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("CertType") = DSARCTBL.Tables(0).Rows(0)("CertType")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SubmissionDate") = DSARCTBL.Tables(0).Rows(0)("SubmissionDate")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("EndDate") = DSARCTBL.Tables(0).Rows(0)("EndDate")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("CBOAutoMaturity") = DSARCTBL.Tables(0).Rows(0)("CBOAutoMaturity")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("Autoreneval") = DSARCTBL.Tables(0).Rows(0)("Autoreneval")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("Renevaltype") = DSARCTBL.Tables(0).Rows(0)("Renevaltype")

                        ds.Tables("DEP_tDupCertDetl").Rows(0)("leanmarking") = DSARCTBL.Tables(0).Rows(0)("leanmarking")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("leanmarktype") = DSARCTBL.Tables(0).Rows(0)("leanmarktype")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("CBOCertType") = DSARCTBL.Tables(0).Rows(0)("CBOCertType")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("CBOTaxReason") = DSARCTBL.Tables(0).Rows(0)("CBOTaxReason")

                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SLAB1AMTFRM") = DSARCTBL.Tables(0).Rows(0)("SLAB1AMTFRM")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SLAB1AMTTO") = DSARCTBL.Tables(0).Rows(0)("SLAB1AMTTO")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SLAB2AMTFRM") = DSARCTBL.Tables(0).Rows(0)("SLAB2AMTFRM")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SLAB2AMTTO") = DSARCTBL.Tables(0).Rows(0)("SLAB2AMTTO")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SLAB1PERCENT") = DSARCTBL.Tables(0).Rows(0)("SLAB1PERCENT")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("SLAB2PERCENT") = DSARCTBL.Tables(0).Rows(0)("SLAB2PERCENT")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("TXTPAYTO") = DSARCTBL.Tables(0).Rows(0)("TXTPAYTO")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("TXTIFSC") = DSARCTBL.Tables(0).Rows(0)("TXTIFSC")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("TXTOLD_IFICCODE") = DSARCTBL.Tables(0).Rows(0)("TXTOLD_IFICCODE")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("TXTOLD_BANKNAME") = DSARCTBL.Tables(0).Rows(0)("TXTOLD_BANKNAME")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("TXTOLD_IFSCACCTID") = DSARCTBL.Tables(0).Rows(0)("TXTOLD_IFSCACCTID")
                        ds.Tables("DEP_tDupCertDetl").Rows(0)("TXTOLD_BRNAME") = DSARCTBL.Tables(0).Rows(0)("TXTOLD_BRNAME")

                        ' Unlike the other branches, this reply is wrapped with ColnEntVar rather
                        ' than HeaderCol.
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrArrRetData(0) = "-1"
                        Return StrArrRetData
                    End If

                ' Case N runs four checks in a fixed order and returns "0" with the failing
                ' check's message on the first failure. The checks are FnChk_BrdPrdAcct mode 1
                ' (passing BrID), mode 2 (PrdID), mode 3 (AcctID), then FnChkARCAcctID. The
                ' pending-record lookup only runs once all four pass.
                Case "N"    'CREATE
                    StrArrRetData = ObjBL.FnChk_BrdPrdAcct(UniqueId, P_BrID, P_PrdID, P_BrID, StrErrMsg, StrLang, 1)
                    If StrArrRetData(0) = "0" Then
                        ' The failing check returns its message text in element 1. Copying it into
                        ' StrErrMsg makes FuncSetXMLString embed it in the reply alongside the
                        ' unchanged ds.
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    StrArrRetData = ObjBL.FnChk_BrdPrdAcct(UniqueId, P_BrID, P_PrdID, P_PrdID, StrErrMsg, StrLang, 2)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    StrArrRetData = ObjBL.FnChk_BrdPrdAcct(UniqueId, P_BrID, P_PrdID, P_AcctID, StrErrMsg, StrLang, 3)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    StrArrRetData = ObjBL.FnChkARCAcctID(UniqueId, P_BrID, P_PrdID, P_AcctID, StrErrMsg, StrLang, strOPRTN)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    'Added On 18-Sep-2014 To fetch the already submitted certificate or send for authorization
                    StrArrRetData = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId)
                    ' FnFetchFrmUnAuth looks up a pending entry under StrUnqFlg and StrBrId, and
                    ' there are three outcomes. "6" adds the P009 message and returns ds as sent.
                    ' Any other non-"0" value replaces ds with the stored screen XML. "0" builds
                    ' the reply from FuncGetHeadStatus instead.
                    If StrArrRetData(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", StrLang, "MSG"))
                        StrArrRetData(1) = StrErrMsg
                        ' Element 0 still holds "6" from FnFetchFrmUnAuth, so the caller receives
                        ' that code together with the appended P009 message.
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    ElseIf StrArrRetData(0) <> "0" Then
                        'Connected Table to be added in this method the currentdate records
                        DAOPStatus = objDAL.FuncGetHeadStatus(UniqueId, P_BrID, P_PrdID, P_AcctID, False)
                        If DAOPStatus(0) = "-1" Then
                            dsStatus = objthedll.FnXMLToDS(DAOPStatus(1))
                            dsStatus = Nothing
                        End If
                        ' This is a two-step decode. The pending entry arrives as XML whose first
                        ' row has an XmlStr column holding the saved screen XML, and the second
                        ' FnXMLToDS turns that inner XML into the dataset that replaces ds. The U
                        ' and G branches use the same pattern.
                        ds = objthedll.FnXMLToDS(StrArrRetData(1))
                        ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))

                        ' FnReturnRecStatusEnt is given HeaderCol before the reply is built from
                        ' HeaderCol on the next line, so any change it makes there reaches the
                        ' caller.
                        objBSy.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, StrUnqFlg, HeaderCol, strOPRTN, StrBrId, "N", "N")
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        'Added on 23-Dec-2013
                        DAOPStatus = objDAL.FuncGetHeadStatus(UniqueId, P_BrID, P_PrdID, P_AcctID, False)
                        ' A "-1" result from FuncGetHeadStatus (called with False) means data came
                        ' back. Its first table is renamed ARC_tFileDetl inside a dataset named
                        ' DETAIL. A copy of TBLCONTROLDEF is added because an ADO.NET DataTable
                        ' can belong to only one DataSet, so adding the original would throw.
                        If DAOPStatus(0) = "-1" Then
                            dsStatus = objTTDepr.FnXMLToDS(DAOPStatus(1))
                            dsStatus.DataSetName = "DETAIL"
                            dsStatus.Tables(0).TableName = "ARC_tFileDetl"
                            Dim dsT As DataTable = ds.Tables("TBLCONTROLDEF").Copy()
                            dsStatus.Tables.Add(dsT)
                            StrArrRetData(0) = "-1"
                            StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsStatus, StrErrMsg)
                        Else
                            ' When the head-status lookup gives nothing, the V274 message is added
                            ' and element 0 is set to "0". The reply still carries the request ds.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V274", "VALIDATION", objthedll.FNReadResource("V274", StrLang, "MSG"))
                            StrArrRetData(0) = "0"
                            StrArrRetData(1) = StrErrMsg
                            StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If

                    End If
                    Return StrArrRetData

                ' Case U loads the pending entry by the primary key strPkVal instead of by
                ' StrUnqFlg. Element 0 is returned exactly as FnGETUnAuth gave it.
                Case "U"
                    'Added on 31-Dec-2012 for Authorization
                    StrArrRetData = objAuth.FnGETUnAuth(UniqueId, strPkVal)
                    ds = objthedll.FnXMLToDS(StrArrRetData(1))
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    objBSy.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, StrUnqFlg, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return StrArrRetData
                ' Case V runs the same four checks as N, but a failure in the fourth check does
                ' not return early. On success it queries head status with True instead of False
                ' and uses P019 instead of V274 when nothing is found.
                Case "V"    'Verify - Un validated record
                    StrArrRetData = ObjBL.FnChk_BrdPrdAcct(UniqueId, P_BrID, P_PrdID, P_BrID, StrErrMsg, StrLang, 1)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    StrArrRetData = ObjBL.FnChk_BrdPrdAcct(UniqueId, P_BrID, P_PrdID, P_PrdID, StrErrMsg, StrLang, 2)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    StrArrRetData = ObjBL.FnChk_BrdPrdAcct(UniqueId, P_BrID, P_PrdID, P_AcctID, StrErrMsg, StrLang, 3)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        Return StrArrRetData
                    End If
                    StrArrRetData = ObjBL.FnChkARCAcctID(UniqueId, P_BrID, P_PrdID, P_AcctID, StrErrMsg, StrLang, strOPRTN)
                    If StrArrRetData(0) = "0" Then
                        StrErrMsg = StrArrRetData(1)
                        StrArrRetData(0) = "0"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        DAOPStatus = objDAL.FuncGetHeadStatus(UniqueId, P_BrID, P_PrdID, P_AcctID, True)
                        If DAOPStatus(0) = "-1" Then
                            dsStatus = objTTDepr.FnXMLToDS(DAOPStatus(1))
                            dsStatus.DataSetName = "DETAIL"
                            dsStatus.Tables(0).TableName = "ARC_tFileDetl"
                            Dim dsT As DataTable = ds.Tables("TBLCONTROLDEF").Copy()
                            dsStatus.Tables.Add(dsT)
                            StrArrRetData(0) = "-1"
                            StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, dsStatus, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", StrLang, "MSG"))
                            StrArrRetData(0) = "0"
                            StrArrRetData(1) = StrErrMsg
                            StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                        End If
                    End If
                    Return StrArrRetData
                Case "H"
                    'Added on 21-July-2012 for History
                    Dim DsUnAuth As New DataSet
                    Dim CApprDs As New DataSet
                    Dim DCloseTbl As New DataTable

                    Dim StrArrStsApp(2) As String
                    ' Case H looks up by primary key. StrArrRetData is only filled when FnSelect_H
                    ' returns "-1". Otherwise the array is returned with its elements unset, while
                    ' FnReturnRecStatusEnt still runs.
                    StrArrStsApp = objDAL.FnSelect_H(UniqueId, strPkVal)
                    'added on 1July-2014
                    If StrArrStsApp(0) = "-1" Then
                        CApprDs = objthedll.FnXMLToDS(StrArrStsApp(1))
                        ' TBLCONTROLDEF is copied for the same reason as in the N branch: the
                        ' original table already belongs to ds and cannot be added to a second
                        ' DataSet.
                        DCloseTbl = ds.Tables("TBLCONTROLDEF").Copy()
                        CApprDs.Tables.Add(DCloseTbl)
                        StrArrRetData(0) = "-1"
                        StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, CApprDs, StrErrMsg)
                    End If
                    objBSy.FnReturnRecStatusEnt(UniqueId, StrLang, StrMnuId, StrUnqFlg, HeaderCol, strOPRTN, StrBrId, "N", "N")
                    Return StrArrRetData
                Case "G"
                    'Added on 27-Aug-2013 for Draft
                    StrArrRetData = objDraft.FnGetDraft(UniqueId, strPkVal)
                    ' Case G restores a saved draft through the same two-step decode as pending
                    ' entries.
                    ds = objthedll.FnXMLToDS(StrArrRetData(1))
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"))
                    ' HDU_PK_ID is overwritten with the key that was requested, so the restored
                    ' screen keeps that id whatever the draft XML held.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPkVal
                    StrArrRetData(0) = "-1"
                    StrArrRetData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Return StrArrRetData
            End Select
            ' This point is reached only from M when the stored lookup is not "-1", or for an
            ' operation tag that no case matches. The reply wraps dsRtn from the first parse.
            ' StrRet(0) is not set here, so it holds whatever an earlier call on this instance
            ' left in it.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            ' Throw rethrows with the original stack. The Finally block closes the ObjDB
            ' connection by UniqueId on this path and after every early Return.
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a record. It builds the key from the request, opens its own objDbCon connection and
    ''' transaction, removes pending unauthorized entries first, and deletes the record only if that
    ''' succeeded. It commits only when element 0 ends as "-1", and on an exception it rolls back
    ''' and rethrows. blnAllowOverride is not read.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim objDbCon As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim dsRes As New DataSet
        Dim ColnEntVar() As Collection
        Dim StrInstrCtlCode, strTraCode, StrStaDt, StrEndDt, strMenuId, strCtrlCode, strID, StrSubCode, strUserId, StrBrId, strLogDt, strDayEndId, strExpiryDt, strUnqID As String
        Dim LogDt, UniqueId, ConStr As String
        Dim P_BrID, P_PrdID, P_AcctID, P_CertType As String
        Dim strUnqFlg As String
        Try
            Dim strArr(2) As String
            'Common function call to interpret the XML Input received
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' This method reads every header value from ColnEntVar; there is no separate HeaderCol
            ' parse here.
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strMenuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            LogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Same key rule as FnFetchFrmDB: menu id, user id, then date-time. It keys the
            ' objDbCon connection and transaction.
            UniqueId = strMenuId & strUserId & LogDt
            StrLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The key fields are read by column position 1, 3, 5 and 6 of the first table, not by
            ' name. Reordering the columns in the schema changes which values make up the key.
            ' FnSetToDB uses the same positions.
            P_BrID = ds.Tables(0).Rows(0)(1)
            P_PrdID = ds.Tables(0).Rows(0)(3)
            P_AcctID = ds.Tables(0).Rows(0)(5)
            P_CertType = ds.Tables(0).Rows(0)(6)
            If P_AcctID = "" Then
                P_AcctID = P_CertType
            End If
            strUnqFlg = P_BrID & "|" & P_PrdID & "|" & P_AcctID

            objDbCon.FuncCreateConnection(UniqueId, objBConfg.GetCnStr)
            objDbCon.FuncBeginTransaction(UniqueId)

            objDAL.ScrXmlSchema = ScrXmlSchema
            ' Pending entries are removed using the same StrUnqFlg and StrBrId that FnInsert and
            ' FnUpdate used to store them. A result of "-1" is needed before the main delete runs.
            strArr = objAuth.FnDelUnAuthRecs(UniqueId, strMenuId, strUnqFlg, StrBrId)

            If strArr(0) = "-1" Then
                strArr = objDAL.FnDelete(UniqueId, P_BrID, P_PrdID, P_AcctID)
                ' The P002 message is added only when FnDelete reports "-1". Any other result
                ' passes through in element 0 with no added message and is not committed.
                If strArr(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objthedll.FNReadResource("P002", StrLang, "MSG"))
                End If
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Else
                ' When removing pending entries fails, element 0 is forced to "0" and the returned
                ' text becomes the message in the reply.
                strArr(0) = "0"
                StrErrMsg = strArr(1)
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            End If
            ' Commit happens only for "-1". For every other outcome this method does not call
            ' commit, and the Finally block closes the connection.
            If strArr(0) = "-1" Then
                objDbCon.FuncCommitTransaction(UniqueId)
            End If
            Return strArr

        Catch ex As Exception
            objDbCon.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            objDbCon.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Saves screen data. It parses into HeaderCol/Detailds, fills the shared fields the helpers
    ''' read, and opens an ObjDB transaction keyed by UniqueId. It then dispatches on evOprtnTag to
    ''' a parameterless helper. Afterwards it commits when ErrorFlag is 0 and rolls back otherwise,
    ''' then returns ReturnString with element 1 holding Detailds plus the collected messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim blnExist, Islink, blnRMandtry As Boolean
        Dim strArKRetVal(3) As String
        Dim StrUpdStatus, ReccurExist, StrErrorFlag As String
        Dim rCount As Integer
        Dim strexsists, StrStatusUpd As String
        Dim RecrExist, AprfMtrx, TiqId As String()
        Dim LogDt As String

        Try
            Dim dsErr As New DataSet
            StrRet(0) = "-1"
            'Common function call to interpret the XML Input received
            StrUpdStatus = "-1"
            ' ErrorFlag is reset for every call because the helpers only ever set it to 1. Without
            ' the reset, a failure from an earlier call on the same instance would roll back this
            ' one.
            ErrorFlag = 0
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, Detailds, StrErrMsg, _ScrXmlSchema)
            'Return values from XML 
            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            LogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            ' The key is read by column position as in FnDeleteFrmDB. The helpers rebuild their
            ' own key from the named DEP_tDupCertDetl columns, which must refer to the same
            ' values.
            Dim P_BrID As String = Detailds.Tables(0).Rows(0)(1)
            Dim P_PrdID As String = Detailds.Tables(0).Rows(0)(3)
            Dim P_AcctID As String = Detailds.Tables(0).Rows(0)(5)
            Dim P_CertType As String = Detailds.Tables(0).Rows(0)(6)
            Dim StrUnqFlg, strPrdInfo As String
            If P_AcctID = "" Then
                P_AcctID = P_CertType
            End If
            StrUnqFlg = P_BrID & "|" & P_PrdID & "|" & P_AcctID
            ' strPKID is kept in a field so FnDraftConfirm can delete the confirmed draft by it.
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' Here the key starts with the screen id rather than the menu id. For example, "S5",
            ' "U7" and "T1" give "S5U7T1". The helpers pass this same field to their data calls,
            ' and the commit or rollback below uses it.
            UniqueId = StrScrId & StrCtdBy & LogDt
            ConStr = objBConfg.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ObjDB.FuncBeginTransaction(UniqueId)
            ReturnString(0) = "-1"
            ObjBL.ScrXmlCaption = _ScrXmlCaption
            ObjBL.ScrXmlSchema = _ScrXmlSchema
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case Operation
                ' Case NC: FnInsert sets ErrorFlag to 1 when the main insert returns "0".
                ' Otherwise the P006 message is added and the reply is marked "-1".
                Case "NC"
                    FnInsert()
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"))
                    Else
                        ReturnString(0) = "0"
                    End If
                ' Case MC: element 0 of FnUpdate is compared with the numbers -2 and -3 through
                ' implicit conversion of its string value. "-2" or "-3" adds V274 with the text
                ' FnUpdate returned but still commits. "-1" adds P001. Any other value marks "0"
                ' and sets ErrorFlag so the update rolls back.
                Case "MC"
                    strArKRetVal = FnUpdate()
                    If strArKRetVal(0) = -2 Then
                        'added on 30-Jul-2015
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V274", "VALIDATION", strArKRetVal(1))
                        ReturnString(0) = "-1"
                    ElseIf strArKRetVal(0) = -3 Then
                        'added on 25-Jun-2015
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V274", "VALIDATION", strArKRetVal(1))
                        ReturnString(0) = "-1"
                    ElseIf strArKRetVal(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"))
                        ReturnString(0) = "-1"
                    Else
                        ReturnString(0) = "0"
                        ErrorFlag = 1
                    End If


                ' Case GC inserts through FnInsert and then deletes the draft. The reply is marked
                ' "-1" with P006 whatever FnInsert did, while ErrorFlag still decides commit or
                ' rollback.
                Case "GC" 'Draft Confirm - Insert/Update,Delete
                    FnDraftConfirm()
                    ReturnString(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"))
                ' Case NF saves the draft. Its message is read with "en-US" rather than StrLang.
                Case "NF" 'New Draft - Insert
                    FnInsertDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"))

                ' Case GF: FnUpdateDraft only calls FnInsertDraft, so this case has the same
                ' delete-then-insert effect as NF.
                Case "GF" 'Update Draft - Update
                    FnUpdateDraft()
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", "en-US", "MSG"))

                ' Case R: FnReject adds its own message and may set ErrorFlag and ReturnString(0).
                Case "R" 'Reject
                    FnReject()

                ' Case A: FnApprove adds its own message but does not change ReturnString(0),
                ' which stays "-1" from the start of this method.
                Case "A" 'Approve
                    FnApprove()

            End Select

            ' This single commit or rollback covers all work a helper did under UniqueId in this
            ' request.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)

            End If
            ReturnString(1) = objXMLMsg.FuncSetXMLString(HeaderCol, Detailds, StrErrMsg)
            Return ReturnString
        Catch ex As Exception
            ' On any exception the transaction is rolled back before the rethrow. The Finally
            ' block then closes the connection.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Prepares the first screen for a new entry. It parses the request, writes the user's branch
    ''' id from the evBrId header into DEP_tDupCertDetl.BrID and TBLCONTROL.OprBrID, and returns
    ''' that dataset with element 0 "-1". It reads no record data from the database.
    ''' blnAllowOverride is not read.
    ''' </summary>
    Public Function FnInitPage(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Dim Str, strMenuId, UnqID, strUserId, strLogDt, strSOPValues, strListItm, stMapNm, strUnqFlg As String
        Dim dsChl As New DataSet
        Dim dsTblAttr, dsObj1, dsObj2 As DataSet
        Dim strDynXml, strTmp, strRes, strFil, strDefault, StrUserDB, StrDbName, StrObjDB, strObjDBName, strMappName, strMsg, ConStr As String
        Dim strArr(2) As String
        Dim strOPTXML As String

        Try

            'dsobj As Dataset and reading the values to COmmon Function
            objXMLMsg.FuncGetXMLString(strXmlMsg, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            'ds = used as dateset and reading the values to COmmon Function
            objXMLMsg.FuncGetXMLString(strXmlMsg, dsChl, ds, StrErrMsg)
            ' Both DEP_tDupCertDetl and TBLCONTROL must come back from the parse with at least one
            ' row, or these assignments throw.
            dsobj.Tables("DEP_tDupCertDetl").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ConStr = objBConfg.GetCnStr()
            objDATxn.FuncCreateConnection(strUnqID, ConStr)

            strMenuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strUserId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            UnqID = strMenuId & strUserId & strLogDt
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for strPurpose as dataset XML. The menu id and branch id values go in
    ''' evNames and their parameter names p_MnuID and p_BrID go in evVal. The two collections are
    ''' paired by position, so the Add calls must stay in the same order in both.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strXml As String) As String
        Try
            Dim dsobj As New DataSet
            Dim evNames As New Collection
            Dim evVal As New Collection
            Dim DLStr As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' This key puts the user id before the menu id, unlike the other methods, and is
            ' stored in the shared strUnqID field.
            strUnqID = strUsrID & StrMnuId & strLogDt

            evNames.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            evNames.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            evVal.Add("p_MnuID")
            evVal.Add("p_BrID")

            'CommonfunctionCall to interpret the Entity Collection
            objDALBSy.FuncInitComp()
            dsobj = objDALBSy.FnRtnListItem(strUnqID, strPurpose, evNames, evVal)
            DLStr = objthedll.FnDSToXML(dsobj)
            Return DLStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a MSGBOXSET block inside the ERRMSG element of StrXML, in place. It removes every
    ''' "&lt;/ERRMSG&gt;" and then appends the block plus one closing tag. For example,
    ''' "&lt;ERRMSG&gt;&lt;M/&gt;&lt;/ERRMSG&gt;" with "YN", "B1" and "E1" becomes
    ''' "&lt;ERRMSG&gt;&lt;M/&gt;&lt;MSGBOXSET&gt;&lt;BTNTYPE&gt;YN&lt;/BTNTYPE&gt;&lt;DEFFOCUS&gt;B1&lt;/DEFFOCUS&gt;&lt;DEFEVENT&gt;E1&lt;/DEFEVENT&gt;&lt;/MSGBOXSET&gt;&lt;/ERRMSG&gt;".
    ''' An empty StrBtnType leaves StrXML unchanged, and the values are inserted as given.
    ''' </summary>
    Public Function FnAppenMsgSet(ByRef StrXML As String, ByVal StrBtnType As String, ByVal StrDefFocus As String, ByVal StrDefEvent As String)
        Try
            If StrBtnType <> "" Then
                StrXML = Replace(StrXML, "</ERRMSG>", "")
                StrXML = StrXML & "<MSGBOXSET><BTNTYPE>" & StrBtnType & "</BTNTYPE>" & "<DEFFOCUS>" & StrDefFocus & "</DEFFOCUS>" & "<DEFEVENT>" & StrDefEvent & "</DEFEVENT></MSGBOXSET></ERRMSG>"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Merges entries into the PendingApp and ActualApp XML held in the first TBLCONTROL row of
    ''' DSDD. An empty PendingApp gets a fixed Apprptn default. ActualApp is extended with the XML
    ''' of ds when no existing entry matches the AcctNo/PrdID/BrID of DSDD's first row, or is set
    ''' from ds when it was empty and ds has rows. Both values are then written back to the row.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim ds, DSDD, DSCR As New DataSet
            Dim errDesc, StrPrdID As String
            Dim TbSCntrlRws As Integer
            Dim StrPendingApp, StrAppApprp, strPAppEnd, StrUnqPAppTemp As String
            StrPendingApp = DSDD.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            StrAppApprp = DSDD.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            If StrPendingApp = "" Then
                StrPendingApp = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"
            End If

            If StrAppApprp <> "" Then
                DSCR = objthedll.FnXMLToDS(StrAppApprp)
                Dim dv As DataView = New DataView(DSCR.Tables(0))
                ' The filter is set on the table's DefaultView, and the Count on the next line
                ' reads that same view, so it counts matching rows. The values are placed inside
                ' single quotes in the filter text.
                dv.Table.DefaultView.RowFilter = "AcctID='" & DSDD.Tables(0).Rows(0).Item("AcctNo") & "' and PrdID='" & DSDD.Tables(0).Rows(0).Item("PrdID") & "' and BrID='" & DSDD.Tables(0).Rows(0).Item("BrID") & "'"
                If dv.Table.DefaultView.Count = 0 Then

                    If StrAppApprp = "" Then
                        StrAppApprp = StrAppApprp & objthedll.FnXMLInAttrFrmt(ds)
                    Else
                        ' Splicing keeps a single root element. Removing "<Apprptn>" from the new
                        ' XML and putting the rest where the old closing tag was turns
                        ' "<Apprptn><A/></Apprptn>" plus "<Apprptn><B/></Apprptn>" into
                        ' "<Apprptn><A/><B/></Apprptn>".
                        strPAppEnd = objthedll.FnXMLInAttrFrmt(ds).Replace("<Apprptn>", "")
                        StrAppApprp = StrAppApprp.Replace("</Apprptn>", strPAppEnd)
                    End If
                End If
            Else
                If ds.Tables.Count <> 0 Then
                    If ds.Tables(0).Rows.Count <> 0 Then
                        StrAppApprp = objthedll.FnXMLInAttrFrmt(ds)
                    End If
                End If
            End If
            DSDD.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = StrPendingApp
            DSDD.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrAppApprp
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one TBLOMTASK row that tells the screen how to treat control CtlID. By default it
    ''' overwrites the last row. With IsNewDataRow it appends a new row first. Each flag is written
    ''' when supplied and written as "" when omitted, so the row never keeps values from an earlier
    ''' call.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                  ByVal CtlID As String,
                  Optional ByVal yRnEnable As Char = Nothing, _
                  Optional ByVal yRnVisible As Char = Nothing, _
                  Optional ByVal yRnReadOnly As Char = Nothing, _
                  Optional ByVal yRnRowHide As Char = Nothing, _
                    Optional ByVal yRnClearCtl As Char = Nothing, _
                  Optional ByVal FocusToCtlID As String = Nothing, _
                  Optional ByVal IsNewDataRow As Boolean = False _
                  )
        Try

            ' i starts at the last row index. For example, with 3 rows i is 2; with IsNewDataRow
            ' it becomes 3, and since Count 3 <= 3 a row is added and index 3 is written. With an
            ' empty table and IsNewDataRow False, i is -1 and the row access throws.
            Dim i As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                i += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim dr As DataRow
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID
            ' An omitted Char is Nothing, which is Chr(0), so passing Chr(0) explicitly is also
            ' written as "". For FocusToCtlID, the String comparison with Nothing treats "" the
            ' same way.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a String column named ItmName to the first table and sets that column in its first row.
    ''' Columns.Add throws when the name already exists, so each name can be assigned only once per
    ''' dataset, and the table must already have a row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stored for callers. This class does not read ParentScrId elsewhere.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' When ParentMnuId is non-empty, FnInsert checks for an existing pending entry before storing
    ''' a new one.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Stored for callers. This class does not read ParentXML elsewhere.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Handles screen events; only TextChanged on TXTGLHeadId triggers a lookup. A successful head
    ''' lookup returns ds unchanged with "-1". A failed lookup for an empty value still returns
    ''' "-1", so clearing the field raises no error. A failed lookup for a non-empty value returns
    ''' "0" with the returned text as the message. Every other control or event returns the input
    ''' XML as it came, marked "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXmlMsg As String, ByVal ctrlName As String, ByVal EventName As String, Optional ByVal CtrlSpecValue As String = "") As String()
        Dim objDL As DAL_WELNONO.clsWELNONO
        Dim StrArrRetUIData(2), ReccurExist, strchk, StrArrfetDlnk(2) As String
        Dim retDS As DataSet
        Dim dsHead As New DataSet
        Dim SCValue As String = CtrlSpecValue
        Dim strListItm As String
        Dim StrMnuIds, GLCode, strMORTCtrlId, strGBCDtl, LnCurID, AcctNo, StrSubPrdRet, StrSubPrdId, StrMOI As String
        Dim dvFilter As DataView
        Dim P_SBID, P_BrID, P_AcctID, P_PrdID, P_YN, P_Date, P_NARRATION As String
        Dim RetString(2) As String
        Dim ds1 As DataSet
        Dim strUserId, strLogDt, LogDt, UniqueId As String
        Try
            'Common function call to interpret the XML Input received
            objXMLMsg.FuncGetXMLString(strXmlMsg, HeaderCol, ds, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConn = objBConfg.GetCnStr()

            StrMnuIds = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUserId = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            LogDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Same key rule as FnFetchFrmDB. It keys the ObjDB connection that the Finally block
            ' closes.
            UniqueId = StrMnuIds & strUserId & LogDt
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")


            ObjDB.FuncCreateConnection(UniqueId, strConn)
            objDAL.ScrXmlCaption = ScrXmlCaption
            objDAL.ScrXmlSchema = ScrXmlSchema
            If ctrlName = "TXTGLHeadId" And EventName = "TextChanged" Then
                StrArrRetUIData = objDAL.FnGetHeadDetails(UniqueId, SCValue, StrErrMsg, StrLang)
                If StrArrRetUIData(0) = "-1" Then
                    dsHead = objthedll.FnXMLToDS(StrArrRetUIData(1))
                    StrArrRetUIData(0) = "-1"
                    StrArrRetUIData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                Else
                    If Len(SCValue) = 0 Then
                        StrArrRetUIData(0) = "-1"
                        StrArrRetUIData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    Else
                        StrArrRetUIData(0) = "0"
                        StrErrMsg = StrArrRetUIData(1)
                        StrArrRetUIData(1) = objXMLMsg.FuncSetXMLString(HeaderCol, ds, StrErrMsg)
                    End If
                End If
            Else
                StrArrRetUIData(0) = "-1"
                StrArrRetUIData(1) = strXmlMsg
            End If
            Return StrArrRetUIData
        Catch ex As Exception
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Inserts the record held in Detailds and registers it as a pending entry under the
    ''' BrID|PrdID|AcctID key, with CertType used when AcctID is empty. The history mode passed to
    ''' objDAL.FnInsert comes from FnIsHistory only when FnChkApprv returns "0"; otherwise it is
    ''' "N". A "0" from the insert sets ErrorFlag, which makes FnSetToDB roll back.
    ''' </summary>
    Public Function FnInsert() As String
        Try
            Dim StrHistApprove, StrArrCtrlXml, strXml, StrStatus, P_AcctID, StrUnqFlg, StrMod, retRes, TempNum, strrule, ctrlid As String
            Dim StrArrEtry(2), StrArrAutUnAuth(2), StrMapXML, StrHistoryUpd, SecCode(3) As String

            StrArrCtrlXml = objthedll.FnDSToXML(Detailds)

            If Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") <> "" Then
                StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            Else
                StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertType")
            End If
            ' SecCode element 0 selects the mode. "0" asks FnIsHistory for the mode, and any other
            ' value uses "N".
            SecCode = objAuth.FnChkApprv(UniqueId, StrMnuId)
            If SecCode(0) = "0" Then
                StrMod = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            Else
                StrMod = "N"
            End If
            StrArrEtry = objDAL.FnInsert(UniqueId, StrArrCtrlXml, StrScrId, StrMod, StrCtdBy, StrCtdDt)
            If StrArrEtry(0) = "0" Then
                ErrorFlag = 1
            Else
                ' With a parent menu id set, the existing pending entry is looked up first. Each
                ' branch here ends by calling FnInsertUnAuth with the full Detailds XML.
                If Not _ParentMnuId = "" Then
                    StrArrAutUnAuth = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId)
                    If StrArrAutUnAuth(0) = "0" Then
                        StrArrAutUnAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId, "", StrCtdBy, StrCtdDt, StrArrCtrlXml)
                        If StrArrAutUnAuth(0) = "-1" Then
                            If StrArrAutUnAuth(0) <> "-1" Then
                                retRes = "0"
                            End If
                        Else
                            retRes = "0"
                        End If
                    Else
                        StrArrAutUnAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId, "", StrCtdBy, StrCtdDt, StrArrCtrlXml)
                        If StrArrAutUnAuth(0) <> "-1" Then
                            retRes = "0"
                        End If
                    End If
                Else
                    StrArrAutUnAuth = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId, "", StrCtdBy, StrCtdDt, StrArrCtrlXml)
                    If StrArrAutUnAuth(0) <> "-1" Then
                        retRes = "0"
                    End If
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Updates the record and returns the objDAL.FnUpdate result array, whose element 0 FnSetToDB
    ''' reads as -2, -3, "-1" or other. When FnChkApprv returns anything but "0", the data is stored
    ''' as a pending entry (insert or replace) and the update runs with mode "N" and last argument
    ''' "Y". Otherwise the update runs with the history mode and "N".
    ''' </summary>
    Public Function FnUpdate() As String()
        Try
            Dim StrArrAutUnAuth(3), StrArrLnkInrt(2), StrArrLnkUpd(3), StrArrCtrlXml, StrUnqFlg, StrHistRes(2), StrArrEtry(3), StrSeq, StrModNum, StrMod, StrStatus, strQR As String
            Dim SecCode(3) As String

            ' FnIsHistory is always called, but its result is only used on the "0" path. The
            ' approval path overwrites StrMod with "N".
            StrMod = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            StrArrCtrlXml = objthedll.FnDSToXML(Detailds)
            If Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") <> "" Then
                StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            Else
                StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertType")
            End If
            SecCode = objAuth.FnChkApprv(UniqueId, StrMnuId)

            If SecCode(0) <> "0" Then
                ' FnFetchFrmUnAuth returning "0" means no pending entry exists for the key, so one
                ' is inserted. Otherwise the existing entry is replaced with the current XML.
                StrArrEtry = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId)
                If StrArrEtry(0) = "0" Then
                    'Used to insert the record in the Unauthorized table
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId, "", StrCtdBy, StrCtdDt, StrArrCtrlXml)
                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId, "", StrArrCtrlXml, StrCtdBy, StrCtdDt)
                End If
                StrMod = "N"
                StrArrEtry = objDAL.FnUpdate(UniqueId, StrArrCtrlXml, StrScrId, StrMod, StrCtdBy, StrCtdDt, Operation, "Y")
            Else

                StrArrEtry = objDAL.FnUpdate(UniqueId, StrArrCtrlXml, StrScrId, StrMod, StrCtdBy, StrCtdDt, Operation, "N")

            End If

            Return StrArrEtry

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Confirms a draft. It inserts first and then deletes the draft stored under strPKID, both
    ''' using the FnSetToDB UniqueId. If FnInsert sets ErrorFlag, FnSetToDB rolls back.
    ''' </summary>
    Public Function FnDraftConfirm() As String
        FnInsert()
        objDraft.FnDeleteDraft(UniqueId, strPKID)
    End Function
    ''' <summary>
    ''' Saves Detailds as a draft under the same three-part key as the other helpers. The delete by
    ''' HDU_PK_ID runs before the insert, so saving again first removes what was stored under that
    ''' id.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim strPKValue, StrUnqFlg, strdrfretres(3) As String
        strPKValue = Detailds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

        If Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") <> "" Then
            StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
        Else
            StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertType")
        End If

        'Delete the remaining Draft Record
        objDraft.FnDeleteDraft(UniqueId, strPKValue)

        ' The whole Detailds XML is stored, which is what the G branch of FnFetchFrmDB later
        ' decodes from XmlStr.
        strdrfretres = objDraft.FnInsertDraft(UniqueId, StrMnuId, StrUnqFlg, StrBrId, "", objthedll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function
    ''' <summary>
    ''' Delegates to FnInsertDraft, so updating a draft is the same delete-then-insert.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        FnInsertDraft()
    End Function
    ''' <summary>
    ''' Also delegates to FnInsertDraft.
    ''' </summary>
    Public Function FnDraftUpdate() As String
        FnInsertDraft()
    End Function
    ''' <summary>
    ''' Rejects a pending entry. It calls objAuth.FnReject, updates the main record with flag "R"
    ''' and the history mode, then removes the pending entry. The message is P004 on success. On
    ''' failure it is E001, ErrorFlag is set and ReturnString(0) is "0", so FnSetToDB rolls back
    ''' everything done here.
    ''' </summary>
    Public Function FnReject() As String
        Dim StrArrAuth(3), strPresHist, strXml, strrejectres, btno, StrUnqFlg As String
        Dim StrArrEtry(3) As String

        If Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") <> "" Then
            StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
        Else
            StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertType")
        End If

        strPresHist = FnIsHistory(UniqueId, StrScrId, StrMnuId)

        StrArrAuth = objAuth.FnReject(UniqueId, StrMnuId, StrUnqFlg, StrBrId)

        StrArrEtry = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(Detailds), StrScrId, strPresHist, StrCtdBy, StrCtdDt, Operation, "R")
        ' The pending entry is deleted before the update result is checked. When the update
        ' failed, the ErrorFlag rollback in FnSetToDB covers this delete as part of the same
        ' request.
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId)

        If StrArrEtry(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
            ErrorFlag = 1
            ReturnString(0) = "0"
        End If

        ' The message text is read with "en-US" rather than StrLang.
        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"))
    End Function
    ''' <summary>
    ''' Approves a pending entry and maps the code returned by objAuth.FnApprove to a message. "1"
    ''' means the stored data is applied to the main record and the pending entry is removed, with
    ''' P003 on success and E014 otherwise. "2" gives P003, "3" and "5" give P007, and "4" gives
    ''' P008. For any other code StrMsgId keeps the value it already had.
    ''' </summary>
    Public Function FnApprove() As String
        Try

            Dim StrArrAuth(3), StrPresHist, StrUnqFlg As String
            Dim StrArrEtry(3) As String

            If Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID") <> "" Then
                StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            Else
                StrUnqFlg = Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|" + Detailds.Tables("DEP_tDupCertDetl").Rows(0).Item("CertType")
            End If
            StrPresHist = FnIsHistory(UniqueId, StrScrId, StrMnuId)

            StrArrAuth = objAuth.FnApprove(UniqueId, StrMnuId, StrUnqFlg, StrBrId, StrCtdBy, StrCtdDt)
            If StrArrAuth(0) = "1" Then
                ' This is the same two-step decode as in FnFetchFrmDB, except the inner XML is
                ' read from column position 0 rather than by the name XmlStr. The result replaces
                ' the shared ds field.
                ds = objthedll.FnXMLToDS(StrArrAuth(1))
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                ' The approved data comes from the pending entry rather than from Detailds.
                ' Detailds is only used here to build the key.
                StrArrEtry = objDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, StrPresHist, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrUnqFlg, StrBrId)
                If StrArrEtry(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    ' Unlike FnReject, this failure does not set ErrorFlag, so FnSetToDB still
                    ' commits the request.
                    StrMsgId = "E014"
                End If
            ElseIf StrArrAuth(0) = "2" Then
                StrMsgId = "P003"
                StrArrAuth(0) = "-1"
            ElseIf StrArrAuth(0) = "3" Then
                StrMsgId = "P007"
            ElseIf StrArrAuth(0) = "4" Then
                StrMsgId = "P008"
            ElseIf StrArrAuth(0) = "5" Then
                StrMsgId = "P007"
            End If
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"))
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
