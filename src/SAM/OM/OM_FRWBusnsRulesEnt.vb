Imports System.Data.SqlClient

Imports TTDataAccess.FRW
Imports WELNONO.SAM.DAL
Imports WELNONO.SAM.BL
Imports WELNONOFRW.FRW
Imports WELNONO.BO_WELNONO
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DALAppropriation
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BRValidation

Namespace SAM.OM
Partial Public Class OM_FRWBusnsRulesEnt
    ''' <summary>
    ''' Instance-level state shared by the methods: FnSetToDB fills HeaderCol, Detailds, UniqueId,
    ''' StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId, Operation and StrLang. FnInsert, FnUpdate,
    ''' FnReject, FnApprove and the draft routines read them without taking parameters. Those
    ''' helpers therefore only give sensible results after FnSetToDB has parsed a request on the
    ''' same instance.
    ''' </summary>
    Dim ObjBL As New BL_FRWBusnsRulesEnt
    Dim StrMsgId As String
    Dim strPKID As String
    Dim strOPRTN As String
    Dim ds As DataSet
    Dim dsobj As DataSet
    Dim dsRtn As DataSet
    Dim StrMnuId, StrScrId, StrCtdBy, StrCtdDt, StrBrId As String
    Private Operation As String
    Private UniqueId As String
    Private ConStr As String
    Private StrLang As String
    Private XMLString As String
    ''' <summary>
    ''' Message XML built up during a request through FuncAppendMessage and then handed to
    ''' FuncSetXMLString, so it travels back inside the reply.
    ''' </summary>
    Private strerrmsg As String
    ''' <summary>
    ''' Declared as String but set to 0 or 1 and compared with 0. FnInsert and FnUpdate set it to 1
    ''' when the DAL reports failure, and FnSetToDB commits only while it is still 0.
    ''' </summary>
    Private ErrorFlag As String
    ''' <summary>
    ''' Three slots (indexes 0 to 2). FnSetToDB uses slot 0 as its status ("-1" success, "0"
    ''' failure) and slot 1 as the reply XML.
    ''' </summary>
    Dim ReturnString(2) As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied onto the BL and DAL objects, so it
    ''' must be set before any public entry point runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' When non-empty, FnInsert and FnInsertSBRule look up an existing unauthorized record before
    ''' writing one. Both outcomes of that lookup write it the same way.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim objsys As New clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objtheysdll As New StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objxml As New TTXMLMessage.clsXMLMessage
    Dim objadd As New DAL_Address
    Dim strprdid, HDNAdds, strscreenxml, strconn, strunqid As String
    Dim StrRet(2), strdraft, strstatus, StrLclRet(2) As String
    Private strchanges As String
    Private strcashname As String
    Private struniqueid, strmode, strCrtdBy, strCrtdDt, strScrChangXML, strScrMnVal, strscreen As String
    Private strKeyFld, strTblName, strid, strlinkid, strprid, strproductid As String
    Private strtxnflag, straddxml, stradd As String
    ''' <summary>
    ''' colnEntVar is the header collection from the first parse in FnFetchFrmDB. It is paired with
    ''' the merged result dataset when M, V and H return a stored record.
    ''' </summary>
    Private colnEntVar() As Collection, colparam, colmaster, colln As Collection
    Private Strgrid, straddr As String
    Private Stredit, StrHis, straddress, strXmladd As String
    Private straccid, strsubid As String
    Private intj As Integer
    Private strGrdDtls, StrMsgParam, strMenuID, StrAuthID, stroprbrid As String
    Dim Ret(2) As String
    Dim dsdesc As New DataSet
    Private objAddrDCol As DataColumn
    Dim dss As DataSet
    Dim DsMst, objds, dsnew, objds1, dsapp, dsby, dsdraft, dscashname, dsHis, dssel, ds1 As New DataSet
    Dim dssupd As DataSet
    Dim dsgur As New DataSet
    Dim dsadd As New DataSet
    Dim drflds As DataRow
    Dim ObjXmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim dsgrid, dsAuth, dsom, dsGrdDtls As New DataSet
    Dim dsGrdTp, dstmp As New DataSet
    Dim dsAddrs As DataSet
    Dim dsaddss As New DataSet
    Dim inti, i As Integer
    Private strguardid As String
    Private intAuthper As Integer
    Private strDatetime As String
    Dim strchkapp(2) As String
    Dim blnAllowOverride As String
    Dim ObjTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' DAL object shared by all methods. FnDeleteFrmDB and FnCallFrmUIEvent copy the screen schema
    ''' and caption onto it before use.
    ''' </summary>
    Dim ObjDAL As New clsDAL_FRWBusnsRulesEnt
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private strActionTag As String
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Holds the connection and transaction that FnSetToDB opens under UniqueId. The other entry
    ''' points create their own DAComCon locals.
    ''' </summary>
    Dim ObjDB As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Handler for the unauthorized copy of a record, used for lookups, inserts, updates, approve
    ''' and reject. FnFetchFrmDB calls FuncInitComp on it before use.
    ''' </summary>
    Dim objAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objBLValdn As New clsDALBusnValidation
    Dim objthedll As New StrManip
    Dim objAdds As New DAL_Address
    Dim objIRC As New clsIRC_IntRoutine
    Dim objARC As New clsAutoRenewal
    ''' <summary>
    ''' Sequence source: FnGenID and FnGenSBRuleID read through GetNextValue, and FnSetID and
    ''' FnSetSBRID advance it through SetNextValue.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim ObjDepAccInt As New clsIRC_IntRoutine
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objbr As New ClsBRValidation
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim ObjApprptn As New clsDALAppropriation
    Dim objparam As New clsintparam
    ''' <summary>
    ''' Detail dataset parsed in FnSetToDB. The helpers serialise it or read BRuleId from the first
    ''' row of its first table, so that table must be the rule table.
    ''' </summary>
    Dim Detailds As New DataSet
    ''' <summary>
    ''' Header collection from parsing the request. FnRtnEntColValue reads values such as evMnuId
    ''' and evBrId from it, and FuncSetXMLString writes it back into the reply, so values changed
    ''' with FnChngEntColValues appear in the response.
    ''' </summary>
    Dim HeaderCol() As Collection
    Dim objUnA As New TTUnAuthorized.TTUnAuthorized

    ''' <summary>
    ''' Plain accessor pairs over the private backing fields, with no checks on the values stored.
    ''' </summary>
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
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the opening reply for the screen. It parses the request into a header collection and
    ''' a DETAIL dataset, copies the header's evBrId into OprBrID on TBLCONTROL's first row, and
    ''' returns status "-1" with the rebuilt XML in slot 1.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim ds As New DataSet
        Dim htTranCol() As Collection
        Dim objxml As New TTXMLMessage.clsXMLMessage
        Dim strMsg As String
        Try
            Dim ReturnValue(2) As String
            ' Names the dataset before FuncGetXMLString fills it and FuncSetXMLString serialises
            ' it.
            ds.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strXml, htTranCol, ds, strMsg, _ScrXmlSchema)
            StrBrId = objWELNONOGEN.FnRtnEntColValue(htTranCol, "evBrId")
            ' TBLCONTROL must exist with at least one row; otherwise Rows(0) throws and the Catch
            ' passes the exception on.
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrBrId
            ReturnValue(0) = "-1"
            ReturnValue(1) = objxml.FuncSetXMLString(htTranCol, ds, strMsg)
            Return ReturnValue
        Catch ex As Exception
            ' Exceptions reach the caller unchanged; Finally still drops the local references.
            Throw
        Finally
            ds = Nothing
            htTranCol = Nothing
            objxml = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Main save entry point. It parses the request into HeaderCol and Detailds, then opens a
    ''' connection and transaction under UniqueId. It dispatches on evOprtnTag: NC to FnInsert, MC
    ''' to FnUpdate, GC to FnDraftConfirm, NF and GF to the draft routines, R to FnReject and A to
    ''' FnApprove. It commits when ErrorFlag is still 0 and rolls back otherwise. Slot 0 of the
    ''' result is the status and slot 1 is the reply XML carrying the accumulated messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Dim grdxml, fs As String
        Dim StrReturn() As String
        Dim ds, dsAppoTxns, dsObligTxn, dsAccInt, dsUnallocPoolBal As New DataSet
        Dim dstmprate As DataSet
        Dim strNewTxn As String
        Dim icnt As Integer
        Dim item, strSchId, strmode As String
        Dim strItmID, strRuleID, strsbrid As String
        Dim grdSRUles As String
        Dim BL As New BL_FRWBusnsRulesEnt
        Try
            StrRet(0) = "-1"
            strmode = "-1"
            ' Resets a flag that may be left at 1 by an earlier call on this instance, since the
            ' helpers only ever set it to 1.
            ErrorFlag = 0
            XMLString = strXml
            ' Fills the class-level HeaderCol and Detailds that every helper called below reads.
            ObjXmlmsg.FuncGetXMLString(strXml, HeaderCol, Detailds, strerrmsg, _ScrXmlSchema)

            StrMnuId = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            strDatetime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objBSyGen.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")

            ' BRuleId comes from the first row of the first table, so table order in the parsed
            ' dataset matters here.
            strItmID = Detailds.Tables(0).Rows(0)("BRuleId")
            item = strItmID
            ' Draft key from TBLCONTROLDEF; FnDraftConfirm later deletes the draft stored under
            ' it.
            strPKID = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Connection key made from screen id, user id and request timestamp. For example,
            ' screen S1, user U1 and time T1 give "S1U1T1". Every DAL, auth and sequence call in
            ' this request passes it so they share one connection and transaction.
            UniqueId = StrScrId & StrCtdBy & strDatetime
            ConStr = objBConfg.GetCnStr
            ObjDB.FuncCreateConnection(UniqueId, ConStr)
            ' Starts the transaction that the end of this method commits or rolls back; every
            ' helper below runs inside it.
            ObjDB.FuncBeginTransaction(UniqueId, 4096)
            ReturnString(0) = "-1"

            BL.ScrXmlCaption = _ScrXmlCaption
            BL.ScrXmlSchema = _ScrXmlSchema
            ' Drops the first two characters of the rule id: "BR0012" becomes "0012". Mid with
            ' Len(item) as length just takes the rest, and an id shorter than three characters
            ' yields an empty string.
            strSchId = Mid(item, 3, Len(item))
            item = strSchId

            ' For NC and GC the incoming id is compared with the value FnGenID returns for BRU.
            ' Only when they match is the id fixed through FnSetID and the sub-rule ids
            ' renumbered; otherwise the request's ids are kept.
            If Operation = "NC" Or Operation = "GC" Then
                If Detailds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId") = FnGenID(UniqueId, "BRU", StrBrId) Then
                    ' FnSetID returns the sequence value when SetNextValue reports a change, or
                    ' else "BR" plus the stripped id, which rebuilds the original form.
                    strRuleID = FnSetID(UniqueId, item, "BRU", StrBrId)
                    Detailds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId") = strRuleID
                    strsbrid = FnGenSBRuleID(UniqueId, "SBR", StrBrId)
                    ' The sub-rule grid travels as XML inside TBLCONTROL; it is turned into a
                    ' dataset, edited and written back.
                    grdxml = Detailds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml")
                    dsnew = objthedll.FnXMLToDS(grdxml, "")
                    ' Each row gets the current id; then the sequence is advanced with FnSetSBRID
                    ' and the next id is read with FnGenSBRuleID. The FnSetSBRID result is
                    ' replaced at once, so the value carried to the next row is the one
                    ' FnGenSBRuleID returns.
                    For inti = 0 To dsnew.Tables(0).Rows.Count - 1
                        dsnew.Tables(0).Rows(inti)("SubRuleID") = strsbrid
                        strsbrid = FnSetSBRID(UniqueId, item, "SBR", StrBrId)
                        strsbrid = FnGenSBRuleID(UniqueId, "SBR", StrBrId)
                    Next
                    ' Writing the renumbered grid back into Detailds means FnInsert serialises the
                    ' new sub-rule ids.
                    Detailds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = objthedll.FnDSToXML(dsnew)
                End If
            End If
            Select Case Operation
                Case "NC"
                    ' An empty id sets status "-1", which the next block turns into a V013
                    ' validation reply with status "0". That early return happens before the
                    ' commit or rollback step, and Finally still closes the connection.
                    If strItmID = "" Then
                        ReturnString(0) = "-1"
                    Else
                        ReturnString(0) = "0"
                    End If
                    If ReturnString(0) = "-1" Then
                        ReturnString(0) = "0"
                        ' The V013 message names BRuleId as the field, and the reply carries
                        ' Detailds unchanged.
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "V013", "VALIDATION", ObjXmlmsg.FnGetMsg("V013", StrLang, "BRuleId", "", ""), "")
                        ReturnString(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    End If
                    ' FnInsert reports failure only through ErrorFlag; its return value is not
                    ' used here.
                    FnInsert()
                    If ErrorFlag = 0 Then
                        ReturnString(0) = "-1"
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                    Else
                        ReturnString(0) = "0"
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                    End If
                Case "MC"
                    ' FnChkPrd status "0" ends the request with its message in slot 1. Status "-1"
                    ' renumbers new grid rows before the update, and any other status goes
                    ' straight to FnUpdate.
                    ReturnString = BL.FnChkPrd(UniqueId, strItmID, strerrmsg, StrLang)
                    If ReturnString(0) = "0" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "-1" Then
                        If ReturnString(0) = "0" Then
                            strerrmsg = ReturnString(1)
                            ReturnString(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                            Return ReturnString
                        End If
                        strsbrid = FnGenSBRuleID(UniqueId, "SBR", StrBrId)
                        grdxml = Detailds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml")
                        dsGrdTp = objthedll.FnXMLToDS(grdxml, "")

                        ' Only rows whose GrdRecStatus is "NI" get new sub-rule ids; existing rows
                        ' keep theirs. With statuses U, NI, NI, the second and third rows receive
                        ' the first and second ids drawn.
                        For intj = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(intj)("GrdRecStatus") = "NI" Then
                                dsGrdTp.Tables(0).Rows(intj)("SubRuleID") = strsbrid
                                strsbrid = FnSetSBRID(UniqueId, item, "SBR", StrBrId)
                                strsbrid = FnGenSBRuleID(UniqueId, "SBR", StrBrId)
                            End If
                        Next
                        Detailds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = objthedll.FnDSToXML(dsGrdTp)
                        strNewTxn = objthedll.FnDSToXML(Detailds)
                    End If
                    ' FnUpdate runs for every FnChkPrd status except "0", and its outcome picks
                    ' the P001 or E001 message.
                    FnUpdate()
                    If ErrorFlag = 0 Then
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objthedll.FNReadResource("P001", StrLang, "MSG"), "")
                        ReturnString(0) = "-1"
                    Else
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "E001", "PROCESS", objthedll.FNReadResource("E001", StrLang, "MSG"), "")
                        ReturnString(0) = "0"
                    End If
                Case "GC"
                    ' Here FnChkPrd "-1" stops the request with its message, and "0" confirms the
                    ' draft. Any other status does neither, adds no message and leaves the status
                    ' from FnChkPrd.
                    ReturnString = BL.FnChkPrd(UniqueId, strItmID, strerrmsg, StrLang)
                    If ReturnString(0) = "-1" Then
                        ReturnString(0) = "0"
                        strerrmsg = ReturnString(1)
                        ReturnString(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
                        Return ReturnString
                    ElseIf ReturnString(0) = "0" Then
                        ' FnDraftConfirm inserts Detailds through FnInsert and then deletes the
                        ' draft stored under strPKID.
                        FnDraftConfirm(strXml)
                        ' The reply status is set to success here, while the commit decision below
                        ' still follows ErrorFlag, which FnInsert may have set.
                        ReturnString(0) = "-1"
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objthedll.FNReadResource("P006", StrLang, "MSG"), "")
                    End If
                Case "NF"
                    ' Draft saves append the same P005 message in every case, because
                    ' FnInsertDraft reports no outcome back.
                    FnInsertDraft()
                    strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objthedll.FNReadResource("P005", StrLang, "MSG"), "")
                Case "GF"
                    FnUpdateDraft()
                    strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objthedll.FNReadResource("P005", StrLang, "MSG"), "")
                ' FnReject and FnApprove append their own messages and never touch ErrorFlag, so
                ' the transaction is committed after them.
                Case "R"
                    FnReject()
                Case "A"
                    FnApprove()
            End Select

            ' The whole request is committed or rolled back as one unit. For NF, GF, R and A the
            ' flag stays 0; for NC, MC and GC it depends on FnInsert or FnUpdate.
            If ErrorFlag = 0 Then
                ObjDB.FuncCommitTransaction(UniqueId)
            Else
                ObjDB.FuncRollbackTransaction(UniqueId)
            End If
            ReturnString(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, Detailds, strerrmsg)
            Return ReturnString
        Catch ex As Exception
            ' Any exception rolls back before being rethrown, and Finally then closes the
            ' connection.
            ObjDB.FuncRollbackTransaction(UniqueId)
            Throw
        Finally
            ObjDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row. An
    ''' empty ItmVal leaves the new column DBNull in each row, and a name that already exists makes
    ''' Columns.Add throw.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For intI As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intI)(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads a rule for the screen. It parses the request twice (into colnEntVar/dsRtn and into
    ''' HeaderCol/ds), opens a connection under menu id, user id and timestamp, and dispatches on
    ''' the operation tag. N draws a new id or reloads a pending copy. M and V return a pending copy
    ''' or the stored record merged into the request's grid layout. U reads the unauthorized copy, H
    ''' reads through FnSelect_H and G reads a draft. Header status fields are refreshed through
    ''' FnChngEntColValues where a status row is found.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()

        Dim strUniqueCon, strScrCaption, strKeyVal, strScrSchema As String
        Dim strConStr, strDraft As String
        Dim ds, dsgriddd As New DataSet
        Dim strOprBrID As String
        Dim objBDAL As New BL_FRWBusnsRulesEnt
        Dim objDACon As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim strOrg As String
        Dim objBSysGen As New clsWELNONO
        Dim objdrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objsys As New clsWELNONOGEN
        Dim StrEvRecSt, StrEvBrID, StrEvFnArg, StrEvOrg, StrOpRtTg As String
        Dim strGRDREc, StrEvoPrStat As String
        Dim evTmezone As String
        Dim ReturnValue(2) As String
        Dim strgriddd(2) As String, DsTrnTbl(), DsMstTbl(), DsLastAct() As String
        Dim dsmst, dsres As New DataSet
        Dim presentHtCol() As Collection


        Try
            Dim strRetValue(2) As String
            ' This first parse supplies the operation tag, OprBrID and the fallback reply for
            ' unknown tags.
            ObjXmlmsg.FuncGetXMLString(strXml, colnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrOpRtTg = objBSyGen.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            objDATxn.FuncCreateConnection(strunqid, strConStr)
            strOprBrID = dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID")
            ObjXmlmsg.FuncGetXMLString(strXml, HeaderCol, ds, strerrmsg, _ScrXmlSchema)
            strKeyVal = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strConStr = objBConfg.GetCnStr
            strOrg = objBSyGen.FnRtnEntColValue(HeaderCol, "evMnuId")
            StrCtdBy = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objBSyGen.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objBSyGen.FnRtnEntColValue(HeaderCol, "evScrId")
            strDatetime = objBSyGen.FnRtnEntColValue(HeaderCol, "evDateTime")
            ' Connection key from menu id, user id and timestamp; unlike FnSetToDB it starts with
            ' the menu id, not the screen id.
            strUniqueCon = strOrg & StrCtdBy & strDatetime
            StrLang = objBSyGen.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            objDACon.FuncCreateConnection(strUniqueCon, strConStr)
            objAuth.FuncInitComp()

            Dim StrEvBrKeyVal As String
            ' Rule id sent by the screen. Every lookup below uses it except U and G, which use the
            ' HDU_PK_ID key.
            StrEvBrKeyVal = ds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId")


            objBDAL.ScrXmlCaption = _ScrXmlCaption
            objBDAL.ScrXmlSchema = _ScrXmlSchema
            Select Case StrOpRtTg
                Case "N"
                    ' FnChkBruleID status "-1" returns its message with status "0"; any other
                    ' status goes on to draw a new id.
                    ReturnValue = objBDAL.FnChkBruleID(strUniqueCon, StrEvBrKeyVal, strerrmsg, StrLang)
                    If ReturnValue(0) = "-1" Then
                        ReturnValue(0) = "0"
                        strerrmsg = ReturnValue(1)
                        ReturnValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                        Return ReturnValue
                    End If
                    ' A fresh BRU sequence value replaces BRuleID on the form, while the
                    ' unauthorized lookup below still uses the id the request sent.
                    strOPRTN = FnGenID(strUniqueCon, "BRU", StrBrId)
                    ds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleID") = strOPRTN
                    strRetValue = objAuth.FnFetchFrmUnAuth(strUniqueCon, strOrg, StrEvBrKeyVal, StrBrId)
                    ' Status "6" adds the P010 message and returns the form. Status "0" takes the
                    ' FnSelect branch, and any other status reloads the saved XML held in the
                    ' returned row.
                    If strRetValue(0) = "6" Then
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objthedll.FNReadResource("P010", StrLang, "MSG"), "")
                        strRetValue(1) = strerrmsg
                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    ElseIf strRetValue(0) <> "0" Then
                        ' When FuncGetheadStatus gives "-1", its SendToEdit, LstModBy and LstModDt
                        ' values are copied into evRecModifiedStatus, evModifiedBy and
                        ' evModifiedDate before ds is replaced.
                        strchkapp = ObjDAL.FuncGetheadStatus(strUniqueCon, StrEvBrKeyVal)
                        If strchkapp(0) = "-1" Then
                            ds = objthedll.FnXMLToDS(strchkapp(1), "")
                            objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
                            ds = Nothing
                        End If
                        ' The result is XML wrapping a row whose XmlStr column holds the saved
                        ' form XML, so it is unpacked twice.
                        ds = objthedll.FnXMLToDS(strRetValue(1), "")
                        ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)("XmlStr"), "")

                        objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, strOprBrID, "N", "N")

                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    Else
                        strRetValue = ObjDAL.FnSelect(strUniqueCon, StrEvBrKeyVal)
                        ''Put this because there is a possibility to return "-1" if the record is not exists. Once You Open any screen from framework it will check weather the combination keys is already exists or not. if there it returns "1" to set the screen in Edit mode it return "-1" which is not a beter practice so handle it accordingly.
                        strRetValue(0) = "-1"
                        ' The reply is built from ds, which still holds the request data with the
                        ' new id stamped above, and slot 0 is forced to "-1".
                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    End If
                    Return strRetValue
                Case "M"
                    ' M continues only when FnChkPrd does not return "0"; "0" sends its message
                    ' back with status "0".
                    ReturnValue = objBDAL.FnChkPrd(strUniqueCon, StrEvBrKeyVal, strerrmsg, StrLang)
                    If ReturnValue(0) = "0" Then
                        strerrmsg = ReturnValue(1)
                        ReturnValue(0) = "0"
                        ReturnValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                        Return ReturnValue
                    End If
                    strRetValue = objAuth.FnFetchFrmUnAuth(strUniqueCon, strOrg, StrEvBrKeyVal, StrBrId)
                    If strRetValue(0) = "6" Then
                        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objthedll.FNReadResource("P010", StrLang, "MSG"), "")
                        strRetValue(1) = strerrmsg
                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                        Return strRetValue
                    ElseIf strRetValue(0) <> "0" Then
                        strchkapp = ObjDAL.FuncGetheadStatus(strUniqueCon, StrEvBrKeyVal)
                        If strchkapp(0) = "-1" Then
                            ds = objthedll.FnXMLToDS(strchkapp(1), "")
                            objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
                            ds = Nothing
                        End If
                        ds = objthedll.FnXMLToDS(strRetValue(1), "")
                        ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)("XMLstr"), "")

                        ' Every row of the pending copy's sub-rule grid is marked "U" before the
                        ' form is returned.
                        strXml = ds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml")
                        dsres = objthedll.FnXMLToDS(strXml, "")
                        For inti = 0 To dsres.Tables(0).Rows.Count - 1
                            dsres.Tables(0).Rows(inti)("GrdRecStatus") = "U"
                        Next
                        ds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = objthedll.FnDSToXML(dsres)

                        objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, StrBrId, "N", "N")

                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    Else
                        ' FnSltMain reads the stored rule. Status "1" leads to the V017 validation
                        ' reply with status "1"; any other status is treated as a found record.
                        strRetValue = ObjDAL.FnSltMain(strUniqueCon, StrEvBrKeyVal)
                        Dim rsmst = New DataSet
                        Dim resultset = New DataSet
                        Dim dsres2 = New DataSet
                        resultset.DataSetName = "DETAIL"
                        Dim tempdt As New DataTable
                        ' Builds a DETAIL dataset from the stored header table plus copies of the
                        ' request's sub-rule and TBLCONTROL tables. It then puts the stored
                        ' sub-rule rows, renamed ITEMDET inside a NewDataSet, into
                        ' GRDSubRules_GrdXml in attribute format.
                        If Not strRetValue(0) = "1" Then
                            rsmst = objthedll.FnXMLToDS(strRetValue(1), "")
                            tempdt = rsmst.Tables("FRW_tBusnsRulesEnt").Copy
                            resultset.Tables.Add(tempdt)
                            tempdt = ds.Tables("FRW_tBusnssubRules").Copy
                            resultset.Tables.Add(tempdt)
                            tempdt = ds.Tables("TBLCONTROL").Copy
                            resultset.Tables.Add(tempdt)
                            ' The header table is removed so only the sub-rule table is left in
                            ' rsmst when it is rendered as grid XML.
                            rsmst.Tables.Remove("FRW_tBusnsRulesEnt")
                            rsmst.Tables("FRW_tBusnssubRules").TableName = "ITEMDET"
                            rsmst.DataSetName = "NewDataSet"
                            resultset.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = objthedll.FnXMLInAttrFrmt(rsmst)
                            objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, StrBrId, "N", "N")
                            ' When FnFetchRecStat returns "1", its status fields are copied into
                            ' the header. ds is reused only for reading them, while the reply is
                            ' built from resultset.
                            strRetValue = ObjDAL.FnFetchRecStat(strUniqueCon, StrEvBrKeyVal)
                            If strRetValue(0) = "1" Then
                                ds = objthedll.FnXMLToDS(strRetValue(1), "")
                                objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
                            End If
                            ' The reply pairs colnEntVar from the first parse with the merged
                            ' resultset, and the status is forced to "-1".
                            strRetValue(1) = ObjXmlmsg.FuncSetXMLString(colnEntVar, resultset, strerrmsg)
                            strRetValue(0) = "-1"
                            Return strRetValue
                        Else
                            strgriddd(0) = "1"
                            strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", StrLang, "MSG"), "")
                            strgriddd(1) = ObjXmlmsg.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return strgriddd
                        End If
                    End If
                    Return strRetValue
                Case "U"
                    ' U reads the unauthorized copy by HDU_PK_ID, unwraps its XmlStr and returns
                    ' it with whatever status FnGETUnAuth gave.
                    strRetValue = objAuth.FnGETUnAuth(strUniqueCon, strKeyVal)
                    ds = objthedll.FnXMLToDS(strRetValue(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)("XmlStr"), "")
                    objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, StrBrId, "N", "N")
                    strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    Return strRetValue
                Case "V"
                    ' V returns FnChkPrd's message with status "0" when that check gives "0";
                    ' otherwise FnViewSelect decides the reply.
                    strRetValue = objBDAL.FnChkPrd(strUniqueCon, StrEvBrKeyVal, strerrmsg, StrLang)
                    If strRetValue(0) = "0" Then
                        strerrmsg = strRetValue(1)
                        strRetValue(0) = "0"
                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    Else
                        strRetValue = ObjDAL.FnViewSelect(strUniqueCon, StrEvBrKeyVal, strerrmsg, StrLang)
                        Dim rsmst = New DataSet
                        Dim resultset = New DataSet
                        Dim dsres2 = New DataSet
                        resultset.DataSetName = "DETAIL"
                        Dim tempdt As New DataTable
                        ' Any FnViewSelect status other than "1" is merged and returned exactly as
                        ' in M.
                        If Not strRetValue(0) = "1" Then
                            rsmst = objthedll.FnXMLToDS(strRetValue(1), "")
                            tempdt = rsmst.Tables("FRW_tBusnsRulesEnt").Copy
                            resultset.Tables.Add(tempdt)
                            tempdt = ds.Tables("FRW_tBusnssubRules").Copy
                            resultset.Tables.Add(tempdt)
                            tempdt = ds.Tables("TBLCONTROL").Copy
                            resultset.Tables.Add(tempdt)
                            rsmst.Tables.Remove("FRW_tBusnsRulesEnt")
                            rsmst.Tables("FRW_tBusnssubRules").TableName = "ITEMDET"
                            rsmst.DataSetName = "NewDataSet"
                            resultset.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = objthedll.FnXMLInAttrFrmt(rsmst)
                            objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, StrBrId, "N", "N")
                            strRetValue = ObjDAL.FnFetchRecStat(strUniqueCon, StrEvBrKeyVal)
                            If strRetValue(0) = "1" Then
                                ds = objthedll.FnXMLToDS(strRetValue(1), "")
                                objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
                            End If
                            strRetValue(1) = ObjXmlmsg.FuncSetXMLString(colnEntVar, resultset, strerrmsg)
                            strRetValue(0) = "-1"
                            Return strRetValue
                        ElseIf strRetValue(0) = "-1" Then
                            ds.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = strRetValue(1)
                            strRetValue(0) = "-1"
                            strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                        Else
                            ' Status "1" from FnViewSelect gives failure status "0" with the P019
                            ' message over the request's own dataset.
                            strRetValue(0) = "0"
                            strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P019", "Process", ObjTDll.FNReadResource("P019", StrLang, "MSG"), "")
                            strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                        End If
                    End If
                    Return strRetValue
                Case "H"
                    Dim resultset = New DataSet
                    Dim StrRetst(2) As String
                    ' Same merge as M when FnSelect_H does not return "1". With "1", control falls
                    ' to the closing lines, which refresh the record status and return the request
                    ' dataset with status "-1".
                    strRetValue = ObjDAL.FnSelect_H(strUniqueCon, StrEvBrKeyVal)
                    Dim rsmst = New DataSet
                    Dim resultset2 = New DataSet
                    Dim dsres2 = New DataSet
                    resultset2.DataSetName = "DETAIL"
                    Dim tempdt As New DataTable
                    If Not strRetValue(0) = "1" Then
                        rsmst = objthedll.FnXMLToDS(strRetValue(1), "")
                        tempdt = rsmst.Tables("FRW_tBusnsRulesEnt").Copy
                        resultset2.Tables.Add(tempdt)
                        tempdt = ds.Tables("FRW_tBusnssubRules").Copy
                        resultset2.Tables.Add(tempdt)
                        tempdt = ds.Tables("TBLCONTROL").Copy
                        resultset2.Tables.Add(tempdt)
                        rsmst.Tables.Remove("FRW_tBusnsRulesEnt")
                        rsmst.Tables("FRW_tBusnssubRules").TableName = "ITEMDET"
                        rsmst.DataSetName = "NewDataSet"
                        resultset2.Tables("TBLCONTROL").Rows(0)("GRDSubRules_GrdXml") = objthedll.FnXMLInAttrFrmt(rsmst)
                        objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, StrBrId, "N", "N")
                        strRetValue = ObjDAL.FnFetchRecStat(strUniqueCon, StrEvBrKeyVal)
                        If strRetValue(0) = "1" Then
                            ds = objthedll.FnXMLToDS(strRetValue(1), "")
                            objBSyGen.FnChngEntColValues(HeaderCol, "evRecModifiedStatus", ds.Tables(0).Rows(0)("SendToEdit"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedBy", ds.Tables(0).Rows(0)("LstModBy"))
                            objBSyGen.FnChngEntColValues(HeaderCol, "evModifiedDate", ds.Tables(0).Rows(0)("LstModDt"))
                        End If
                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(colnEntVar, resultset2, strerrmsg)
                        strRetValue(0) = "-1"
                        Return strRetValue
                    ElseIf strRetValue(0) = "-1" Then
                        ds.Tables("TBLCONTROL").Rows(0)("GRDItems_GrdXml") = strRetValue(1)
                        strRetValue(0) = "-1"
                        strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    End If
                    objBSysGen.FnReturnRecStatusEnt(strUniqueCon, StrLang, strOrg, StrEvBrKeyVal, HeaderCol, StrOpRtTg, StrBrId, "N", "N")
                    strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    strRetValue(0) = "-1"
                    Return strRetValue
                Case "G"
                    ' G reloads a saved draft by HDU_PK_ID, unwraps XmlStr and puts the key back
                    ' into TBLCONTROLDEF, so a later draft save deletes and replaces the same
                    ' draft.
                    strRetValue = objdrft.FnGetDraft(strUniqueCon, strKeyVal)
                    ds = objthedll.FnXMLToDS(strRetValue(1), "")
                    ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)("XmlStr"), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyVal
                    strRetValue(0) = "-1"
                    strRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                    Return strRetValue
                ' Unknown tags return the first parse rebuilt as XML; slot 0 of strgriddd is never
                ' set on this path, so it stays Nothing.
                Case Else
                    strgriddd(1) = ObjXmlmsg.FuncSetXMLString(colnEntVar, dsRtn, strerrmsg)
                    Return strgriddd
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Only the connection opened under strUniqueCon is closed here.
            objDACon.FuncCloseConnection(strUniqueCon)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a rule inside one transaction. It first removes pending unauthorized rows for the
    ''' key through FnDelUnAuthRecs, and only if that returns "-1" deletes the rule through the DAL.
    ''' Success appends P002 and commits; any other status returns the failing call's message in
    ''' slot 1 with status "0" and rolls back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As String) As String()
        Dim strFGetKeyFldVal, strSchId, strDesc, act, ath, stract As String
        Dim strOrg, strUser, strDate, strOprBrID As String
        Dim objDACon As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objBDAL As New DAL_WELNONO.clsWELNONO
        Dim strConfig As String
        Dim strOPRTN, strUniqueCon As String
        Dim ds As New DataSet
        Dim strShtName As String
        Dim intI As Integer
        Try

            Dim StrRetValue(2) As String

            ObjXmlmsg.FuncGetXMLString(strXml, HeaderCol, ds, strerrmsg, _ScrXmlSchema)

            strOPRTN = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")

            strConfig = objBConfg.GetCnStr
            strOrg = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUser = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            strDate = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            strUniqueCon = strOrg & strUser & strDatetime
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            strFGetKeyFldVal = ds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId")

            objDACon.FuncCreateConnection(strUniqueCon, strConfig)
            objDACon.FuncBeginTransaction(strUniqueCon, 4096)
            ObjDAL.ScrXmlSchema = ScrXmlSchema
            StrRetValue = objAuth.FnDelUnAuthRecs(strUniqueCon, strOrg, strFGetKeyFldVal, StrBrId)
            ' Both steps must return "-1". When the first fails, the DAL delete is skipped and the
            ' first step's slot 1 becomes the message.
            If StrRetValue(0) = "-1" Then
                StrRetValue = ObjDAL.FnDelete(strUniqueCon, strFGetKeyFldVal)
            End If
            If StrRetValue(0) = "-1" Then
                StrRetValue(0) = "-1"
                strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, "P002", "Process", ObjTDll.FNReadResource("P002", StrLang, "MSG"), "")
                StrRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
            Else
                StrRetValue(0) = "0"
                strerrmsg = StrRetValue(1)
                StrRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
            End If
            If StrRetValue(0) = "-1" Then
                objDACon.FuncCommitTransaction(strUniqueCon)
            Else
                objDACon.FuncRollbackTransaction(strUniqueCon)
            End If
            Return StrRetValue
        Catch ex As Exception
            objDACon.FuncRollbackTransaction(strUniqueCon)
            Throw
        Finally
            objDACon.FuncCloseConnection(strUniqueCon)
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a purpose as dataset XML. The request is parsed only to build the key
    ''' from menu id, user id and timestamp, which is passed to clsWELNONO.FnRtnListItem with the
    ''' two remaining arguments left as Nothing.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim StrUser, strDate, StrScrCap, strDBConStr, strOprtn, StrAppXML As String
        Dim objDACon As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objBDAL As New DAL_WELNONO.clsWELNONO
        Dim strFeildValue As String
        Dim strRtn(2) As String
        Dim colnEntVar() As Collection, dsRtn As DataSet
        Dim StrOrg As String
        Dim strChar As String
        Dim strUniqueCon As String

        Try
            ObjXmlmsg.FuncGetXMLString(strxml, colnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strOprtn = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strDBConStr = objBConfg.GetCnStr
            StrOrg = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            StrUser = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDate = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strUniqueCon = StrOrg & StrUser & strDatetime
            dsRtn = New DataSet
            objBDAL.FuncInitComp()
            dsRtn = objBDAL.FnRtnListItem(strUniqueCon, strPurpose, Nothing, Nothing)
            Return ObjTDll.FnDSToXML(dsRtn)
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Handles screen events. Only TextChanged on TXTGLHeadId does any work; every other control
    ''' and event pair echoes the request XML back with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strxml As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As String)

        Dim strrcCode, strFGetKeyFldVal, act, ath, strStat As String
        Dim strOrg, strUser, strDate, stroprtn As String
        Dim strTblName, strFetchFld, StrRtnIFSC As String
        Dim strConfig As String
        Dim objDACon As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objBDAL As New WELNONO.SAM.BL.BL_FRWBusnsRulesEnt
        Dim objdrft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objDALBSy As New DAL_WELNONO.clsWELNONO
        Dim ds As New DataSet
        Dim StrEvBrKeyVal, StrEvRecSt, StrEvBrID, StrEvFnArg, StrEvOrg, StrOpRtTg, StrUniqueCon As String
        Dim strGRDREc, StrEvoPrStat As String
        Dim evTmezone As String
        Try

            Dim StrRetValue(2) As String

            ObjXmlmsg.FuncGetXMLString(strxml, HeaderCol, ds, strerrmsg, _ScrXmlSchema)

            stroprtn = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strConfig = objBConfg.GetCnStr
            strOrg = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            strUser = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            strDate = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evBrId")
            StrScrId = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            strDatetime = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            StrUniqueCon = strOrg & strUser & strDatetime
            StrLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            strFGetKeyFldVal = ds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId")


            objDACon.FuncCreateConnection(StrUniqueCon, strConfig)

            ObjDAL.ScrXmlCaption = ScrXmlCaption
            ObjDAL.ScrXmlSchema = ScrXmlSchema

            If ctrlname = "TXTGLHeadId" And Eventname = "TextChanged" Then

                ' Looks up head details for the rule id. "-1" returns the form unchanged, and an
                ' empty id also returns it unchanged. Otherwise BRuleid is cleared and the DAL's
                ' message goes back with status "0"; for example, a non-empty id whose lookup
                ' gives "0" ends up blank on the screen.
                StrRetValue = ObjDAL.FnGetHeadDetails(StrUniqueCon, strFGetKeyFldVal, strerrmsg, StrLang)
                If StrRetValue(0) = "-1" Then
                    dss = ObjTDll.FnXMLToDS(StrRetValue(1), "")
                    StrRetValue(0) = "-1"
                    StrRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)

                ElseIf Len(strFGetKeyFldVal) = 0 Then
                    StrRetValue(0) = "-1"
                    StrRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                Else
                    ds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleid") = ""
                    StrRetValue(0) = "0"
                    strerrmsg = StrRetValue(1)
                    StrRetValue(1) = ObjXmlmsg.FuncSetXMLString(HeaderCol, ds, strerrmsg)
                End If
            Else
                StrRetValue(0) = "-1"
                StrRetValue(1) = strxml
            End If
            Return StrRetValue

        Catch ex As Exception
            Throw
        Finally
            objDACon.FuncCloseConnection(StrUniqueCon)
        End Try
    End Function

    ''' <summary>
    ''' Inserts sub-rules from Detailds through FnInsSubrule, using the shared state set by
    ''' FnSetToDB. A DAL status of "0" sets ErrorFlag to 1; any other status goes on to write the
    ''' serialised XML to the unauthorized table.
    ''' </summary>
    Public Function FnInsertSBRule() As String
        Try

            Dim StrAuthLsk(3), StrReturn(2) As String
            Dim StrHistory, StrKeyValue, xml, StrInsFlag As String
            Dim StrRetValue(2) As String
            xml = ObjTDll.FnDSToXML(Detailds)
            StrKeyValue = Detailds.Tables(0).Rows(0)("BRuleId")
            StrAuthLsk = objAuth.FnChkApprv(UniqueId, StrMnuId) 'Check weather the screen is authorization enable


            If StrAuthLsk(0) = "0" Then
                StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)  'check history enabled or not
            Else
                StrHistory = "N"
            End If

            StrReturn = ObjDAL.FnInsSubrule(UniqueId, xml, StrKeyValue, StrCtdBy, StrCtdDt)
            If StrReturn(0) = "0" Then
                ErrorFlag = 1
            ElseIf StrReturn(0) <> "0" Then


                ''Store the record in authorization and unauthorization table
                If Not _ParentMnuId = "" Then
                    ' Both outcomes of this lookup insert the same unauthorized record.
                    StrRetValue = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId)
                    If StrRetValue(0) = "0" Then
                        StrRetValue = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId, "", StrCtdBy, StrCtdDt, xml)
                        If Not StrRetValue(0) = "-1" Then
                            StrInsFlag = "0"
                        End If
                    Else
                        StrRetValue = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId, "", StrCtdBy, StrCtdDt, xml)
                        If Not StrRetValue(0) = "-1" Then
                            StrInsFlag = "0"
                        End If
                    End If
                Else
                    StrRetValue = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId, "", StrCtdBy, StrCtdDt, xml)
                    If Not StrRetValue(0) = "-1" Then
                        StrInsFlag = "0"
                    End If
                End If
                ' The status set here stays in a local array; callers see failure only through
                ' ErrorFlag.
                If Not StrInsFlag = "0" Then
                    StrRetValue(0) = "-1"
                Else
                    StrRetValue(0) = "0"
                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Inserts the rule from Detailds. When FnChkApprv returns anything but "0", StrHistory is
    ''' forced to "N", so a successful DAL insert is always followed by an unauthorized copy of the
    ''' XML. When it returns "0", FnIsHistory decides, and the copy is written only if that gives
    ''' "N".
    ''' </summary>
    Public Function FnInsert() As String
        Try

            Dim StrAuthLsk(3), StrReturn(2) As String
            Dim StrHistory, StrKeyValue, xml, StrInsFlag As String
            Dim StrRetValue(2) As String
            xml = ObjTDll.FnDSToXML(Detailds)
            StrKeyValue = Detailds.Tables(0).Rows(0)("BRuleId")
            StrAuthLsk = objAuth.FnChkApprv(UniqueId, StrMnuId) 'Check weather the screen is authorization enable


            If StrAuthLsk(0) = "0" Then
                StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)  'check history enabled or not
            Else
                StrHistory = "N"
            End If

            StrReturn = ObjDAL.FnInsert(UniqueId, xml, StrHistory, StrCtdBy, StrCtdDt)
            ' DAL status "0" is the only failure signal; it sets ErrorFlag so FnSetToDB rolls the
            ' transaction back.
            If StrReturn(0) = "0" Then
                ErrorFlag = 1
            ElseIf StrReturn(0) <> "0" Then


                If StrHistory = "N" Then
                    ''Store the record in authorization and unauthorization table
                    If Not _ParentMnuId = "" Then
                        StrRetValue = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId)
                        If StrRetValue(0) = "0" Then
                            StrRetValue = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId, "", StrCtdBy, StrCtdDt, xml)
                            If Not StrRetValue(0) = "-1" Then
                                StrInsFlag = "0"
                            End If
                        Else
                            StrRetValue = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId, "", StrCtdBy, StrCtdDt, xml)
                            If Not StrRetValue(0) = "-1" Then
                                StrInsFlag = "0"
                            End If
                        End If
                    Else
                        StrRetValue = objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId, "", StrCtdBy, StrCtdDt, xml)
                        If Not StrRetValue(0) = "-1" Then
                            StrInsFlag = "0"
                        End If
                    End If
                End If
                ' As in FnInsertSBRule, this status is local and does not reach the caller.
                If Not StrInsFlag = "0" Then
                    StrRetValue(0) = "-1"
                Else
                    StrRetValue(0) = "0"
                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Updates the stored rule. If FnChkApprv returns other than "0", the XML is first written to
    ''' the unauthorized table: inserted when FnFetchFrmUnAuth gives "0", updated otherwise. History
    ''' is then forced to "N" and the DAL update receives "Y". Otherwise the update uses
    ''' FnIsHistory's answer and "N". Any DAL status other than "-1" sets ErrorFlag.
    ''' </summary>
    Public Function FnUpdate() As String
        Try
            Dim StrRetValue(2), StrReturn(3) As String

            Dim strIsHistory, StrXml, StrPk, StrModStat, StrApRec, StrNewAuth As String


            strIsHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrXml = ObjTDll.FnDSToXML(Detailds)
            StrPk = Detailds.Tables(0).Rows(0)("BRuleId")

            StrReturn = objAuth.FnChkApprv(UniqueId, StrMnuId) 'Check weather the screen is authorization enable

            If Not StrReturn(0) = "0" Then

                StrRetValue = objAuth.FnFetchFrmUnAuth(UniqueId, StrMnuId, StrPk, StrBrId)
                If StrRetValue(0) = "0" Then
                    ' The results of the unauthorized insert or update are not checked; only the
                    ' DAL update drives ErrorFlag.
                    objAuth.FnInsertUnAuth(UniqueId, StrMnuId, StrPk, StrBrId, "", StrCtdBy, StrCtdDt, StrXml)

                Else
                    objAuth.FnUpdateUnAuth(UniqueId, StrMnuId, StrPk, StrBrId, "", StrXml, StrCtdBy, StrCtdDt)

                End If
                strIsHistory = "N"
                StrReturn = ObjDAL.FnUpdate(UniqueId, StrXml, StrScrId, strIsHistory, StrCtdBy, StrCtdDt, Operation, "Y")
                If Not StrReturn(0) = "-1" Then
                    ErrorFlag = 1
                End If


            Else
                StrReturn = ObjDAL.FnUpdate(UniqueId, StrXml, StrScrId, strIsHistory, StrCtdBy, StrCtdDt, Operation, "N")
                If Not StrReturn(0) = "-1" Then
                    ErrorFlag = 1
                End If

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Runs FnInsert and then deletes the draft stored under strPKID; the delete runs whatever
    ''' value ErrorFlag holds afterwards.
    ''' </summary>
    Public Function FnDraftConfirm(ByVal StrXml As String) As String
        Dim strDraft As String

        FnInsert()
        objDrft.FnDeleteDraft(UniqueId, strPKID)
    End Function
    ''' <summary>
    ''' Saves Detailds as a draft under the HDU_PK_ID key. The old draft under that key is deleted
    ''' first, so repeated saves replace it instead of adding another.
    ''' </summary>
    Public Function FnInsertDraft() As String
        Dim StrDraftRes(3) As String
        Dim strDraft, strKeyVal As String
        strDraft = Detailds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        strKeyVal = Detailds.Tables(0).Rows(0)("BRuleId")

        objDrft.FnDeleteDraft(UniqueId, strDraft)
        StrDraftRes = objDrft.FnInsertDraft(UniqueId, StrMnuId, strKeyVal, StrBrId, "", ObjTDll.FnDSToXML(Detailds), StrCtdBy, StrCtdDt)
    End Function
    ''' <summary>
    ''' GF saves the same way as NF, through the delete-then-insert in FnInsertDraft.
    ''' </summary>
    Public Function FnUpdateDraft() As String
        FnInsertDraft()
    End Function
    ''' <summary>
    ''' Same behaviour as FnUpdateDraft.
    ''' </summary>
    Public Function FnDraftUpdate() As String
        FnInsertDraft()
    End Function
    ''' <summary>
    ''' Rejects a pending change. It calls the auth reject, rewrites the rule from Detailds through
    ''' the DAL update with "N", then deletes the unauthorized copy. The reject call's result is
    ''' overwritten, so only the DAL update picks P004 ("-1") or E001. Message text is always read
    ''' for "en-US" rather than StrLang.
    ''' </summary>
    Public Function FnReject() As String
        Dim StrReturn(3) As String
        Dim StrKeyValue, Ishistory As String
        StrKeyValue = Detailds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId")
        Ishistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
        StrReturn = objAuth.FnReject(UniqueId, StrMnuId, StrKeyValue, StrBrId)
        StrReturn = ObjDAL.FnUpdate(UniqueId, ObjTDll.FnDSToXML(Detailds), StrScrId, Ishistory, StrCtdBy, StrCtdDt, Operation, "N")
        objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId)

        If StrReturn(0) = "-1" Then
            StrMsgId = "P004"
        Else
            StrMsgId = "E001"
        End If
        strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", ObjTDll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
    End Function
    ''' <summary>
    ''' Approves a pending change. Status "1" carries the pending XML, which is unwrapped and
    ''' written through the DAL update before the unauthorized copy is deleted; the update result
    ''' picks P003 or E014. "2" counts as success with P003, "3" and "5" map to P007 and "4" to
    ''' P008. Any other status leaves StrMsgId as set by an earlier call.
    ''' </summary>
    Public Function FnApprove() As String
        Dim StrReturn(3) As String
        Try
            Dim ApXml, StrKeyValue, StrHistory As String
            StrKeyValue = Detailds.Tables("FRW_tBusnsRulesEnt").Rows(0)("BRuleId")
            StrHistory = FnIsHistory(UniqueId, StrScrId, StrMnuId)
            StrReturn = objAuth.FnApprove(UniqueId, StrMnuId, StrKeyValue, StrBrId, StrCtdBy, StrCtdDt)
            If StrReturn(0) = "1" Then
                ds = objthedll.FnXMLToDS(StrReturn(1), "")
                ' The second unwrap reads column 0 of the first row rather than a named column, so
                ' the saved XML must be the first column.
                ds = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)(0), "")

                StrReturn = ObjDAL.FnUpdate(UniqueId, objthedll.FnDSToXML(ds), StrScrId, StrHistory, StrCtdBy, StrCtdDt, Operation, "N")
                objAuth.FnDeleteUnAuth(UniqueId, StrMnuId, StrKeyValue, StrBrId)
                If StrReturn(0) = "-1" Then
                    StrMsgId = "P003"
                Else
                    StrMsgId = "E014"
                End If
            ElseIf StrReturn(0) = "2" Then
                StrMsgId = "P003"
                StrReturn(0) = "-1"
            ElseIf StrReturn(0) = "3" Then
                StrMsgId = "P007"
            ElseIf StrReturn(0) = "4" Then
                StrMsgId = "P008"
            ElseIf StrReturn(0) = "5" Then
                StrMsgId = "P007"
            End If
            ' Message text is read for "en-US" regardless of the user's language.
            strerrmsg = ObjXmlmsg.FuncAppendMessage(strerrmsg, StrMsgId, "PROCESS", objthedll.FNReadResource(StrMsgId, "en-US", "MSG"), "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for the purpose from the sequence generator and returns the Value
    ''' column of its first row. With no table or no row, the function reaches its end without a
    ''' Return and yields Nothing.
    ''' </summary>
    Private Function FnGenSBRuleID(ByVal UniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp, dsSchID As New DataSet
            Dim strID As String

            With objSeqGen
                dsTmp = ObjTDll.FnXMLToDS(.GetNextValue(UniqueID, strPurpose, ""), "")

                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strID = dsTmp.Tables(0).Rows(0)("Value")
                        Return strID
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as FnGenSBRuleID. FnSetToDB compares its BRU result with the incoming id, and
    ''' FnFetchFrmDB stamps it on a new rule.
    ''' </summary>
    Private Function FnGenID(ByVal UniqueID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp, dsSchID As New DataSet
            Dim strID As String

            With objSeqGen
                dsTmp = ObjTDll.FnXMLToDS(.GetNextValue(UniqueID, strPurpose, ""), "")

                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strID = dsTmp.Tables(0).Rows(0)("Value")
                        Return strID
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Advances the sequence through SetNextValue with an empty current value. It returns the new
    ''' Value when Changed is not "0", or else strCurVal unchanged. The result must contain a row,
    ''' or Rows(0) throws.
    ''' </summary>
    Private Function FnSetSBRID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsSchID, dsTmp As New DataSet
            Dim strID As String

            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, "", strPurpose, "", ""), "")
                If dsTmp.Tables(0).Rows(0)("Changed") <> "0" Then
                    strID = dsTmp.Tables(0).Rows(0)("Value")
                Else
                    strID = strCurVal
                End If
                Return strID
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Passes the current value to SetNextValue. When Changed is "0", the id is rebuilt by
    ''' prefixing "BR": "0012" gives "BR0012", which reverses the two-character strip done in
    ''' FnSetToDB.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsSchID, dsTmp As New DataSet
            Dim strID As String

            With objSeqGen
                dsTmp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", ""), "")
                If dsTmp.Tables(0).Rows(0)("Changed") <> "0" Then
                    strID = dsTmp.Tables(0).Rows(0)("Value")
                Else
                    strID = "BR" & strCurVal
                End If
                Return strID
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces the inner XML of the first element named TagName and returns the whole document.
    ''' The value is parsed as markup, so it must be well formed, and a missing tag leaves eleObj as
    ''' Nothing, so the assignment throws.
    ''' </summary>
    Public Function SetTagValue(ByVal XMLStr As String, ByVal TagName As String, ByVal value As String) As String

        Dim dom As New Xml.XmlDocument
        dom.LoadXml(XMLStr)
        Dim eleObj As Xml.XmlElement
        eleObj = dom.GetElementsByTagName(TagName).Item(0)
        eleObj.InnerXml = value

        Return dom.InnerXml

    End Function
End Class
End Namespace
