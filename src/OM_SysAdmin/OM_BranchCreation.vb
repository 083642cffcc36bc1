' Handles a branch maintenance screen: create, change, approve, view, edit, delete, list lookups
' and control events. The main entry methods take the screen request XML and call FnAssgnEvToStr
' first, which sets shared fields such as the connection string, user, operation tag and the
' strUnqID key. They then open a connection under that key, call the branch data-access and
' pending-record components, and return a string array with a status in element 0 and the reply
' XML in element 1. Writes run in a read-committed transaction that is committed or rolled back
' according to StrCommitFld. Helper methods append TBLOMTASK rows that tell the screen how to
' enable, show, lock or hide controls, and others fetch sequence values and stamp address columns.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.INTACCTS.DL
Imports WELNONO.DAL_SysAdmin


Namespace OM_SysAdmin
''' <summary>
''' Request values, datasets and status arrays live in instance fields, so each entry method
''' overwrites what the previous call left and later steps read them back; one instance must serve
''' one call at a time.
''' </summary>
Public Class OM_BranchCreation
    Dim objAdds As New DAL_Address
    ''' <summary>
    ''' Supplies the connection string that FnAssgnEvToStr stores in strconn.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objBL As New WELNONO.INTACCTS.BL.BL_BranchCreation
    Dim objdraft As New TTDraft.DAL_Draft

    ''' <summary>
    ''' Branch data access used for the duplicate check, create, change, approve, view and
    ''' pending-record removal.
    ''' </summary>
    Dim objDAL As New DAL_SysAdmin.DAL_BranchCreation
    Dim ObjWELNONO As New clsWELNONO
    Dim objTDll As New TTDeveloper.StrManip
    Dim objTheDll As New TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Every connection and transaction call passes strUnqID as the key, so create, begin, commit,
    ''' roll back and close must all use the same key within one request.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New clsWELNONO
    ''' <summary>
    ''' Sequence store used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum, each call keyed by
    ''' strUnqID and a purpose name.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    Dim objadd As New DAL_Address()
    ''' <summary>
    ''' Pending-record store: FnSetToDB writes to it, FnFetchFrmDB reads from it by HDU_PK_ID,
    ''' FnDeleteFrmDB removes records through it, and FnAssignAddsToDS asks it for approval
    ''' settings.
    ''' </summary>
    Dim objuna As New TTUnAuthorized.TTUnAuthorized()
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Environment entries parsed from the request; the ev values such as evUsrId, evMnuId and
    ''' evBrId are read from it, and FuncSetXMLString writes them back into each reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strSlNo As String
    Dim strchecksum As String
    ''' <summary>
    ''' Commit decision for the open transaction: "-1" commits and any other value rolls back.
    ''' FnSetToDB and FnDeleteFrmDB reset it to "-1" at their start.
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag, set by FnAssgnEvToStr; FnSetToDB branches on NC, GC, MC and
    ''' A, and FnFetchFrmDB on M, N, U and V.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Per-request key built in FnAssgnEvToStr from user, menu and timestamp. It names the
    ''' connection held by objtxn and is passed to the data-access calls.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Pending-record key, taken from the BranchID value in the first row of the screen's first
    ''' table.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim StrCtdBy As String
    Dim StrCtdDt As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String


    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim XMLSchema As String
    ''' <summary>
    ''' Screen input dataset in its original structure. FnSetToDB and FnFetchFrmDB refill this
    ''' shared field, while FnInitPage and FnCallFrmUIEvent declare locals of the same name.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    ''' <summary>
    ''' Output dataset passed to FnAssgnEvToStr; FnSetToDB, FnDeleteFrmDB and FnRtnListItem read
    ''' tables from it after that call.
    ''' </summary>
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet
    Dim DRW As DataRow
    Dim dradd As DataRow
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    ''' <summary>
    ''' Charge list pair checked by FnCallFrmUIEvent; when element 0 equals -1, element 1 is parsed
    ''' as XML and its ChargeID rows are joined into CUS_tAcctCharges.
    ''' </summary>
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' Status pair returned by FnCallFrmUIEvent: element 0 is set to "-1" at its start and to "0"
    ''' when a V002 message is added.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' Loop counter for the charge rows in FnCallFrmUIEvent; FnAssignToDS also uses it as the row
    ''' index when the column already exists.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strScripCode As String
    Dim strScripName As String

    'Function for Page initialisation
    Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Builds the first screen reply without any database call. It parses the request, copies
        ' the caller's evBrId into TBLCONTROL.BranchID and returns status "-1" with the reply XML.
        ' FnAssgnEvToStr runs first so the shared language, user and operation fields are set. The
        ' request must carry a TBLCONTROL table with a first row and a BranchID column, or the
        ' assignment raises an exception.
        Try
            Dim dsRtn As New DataSet
            Dim ColnEntVar() As Collection
            Dim StrRet(2) As String
            dsRtn.DataSetName = "DETAIL"
            ' FnAssgnEvToStr fills the class-level ColnEntVar; the next call fills this method's
            ' local ColnEntVar and dsRtn, and the reply is built from those locals.
            FnAssgnEvToStr(strXml, ColnEntVar, dsRtn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The branch shown on the new screen is the operating branch of the request.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evMnuId before using it, so a value set from
    ''' outside does not reach the pending record.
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

    'Procedure to assign xml values to variables
    Private Function FnAssgnEvToStr(ByVal strXML As String, _
                                    ByRef Coln() As Collection, ByRef dsEv As DataSet)
        ' Sets the shared request state that all the entry methods depend on: connection string,
        ' menu, user, timestamp, language, operation tag, operating branch and screen id. It must
        ' run before FuncCreateConnection, because it supplies strconn and strUnqID. It fills and
        ' reads the class-level ColnEntVar, and dsEv is passed to FuncGetXMLString for the parsed
        ' screen data.
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEv, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: evUsrId "u1", evMnuId "m2" and evDateTime "d 3" give "u1m2d 3", which
            ' becomes "u1m2d3" after the next line removes spaces. Two requests with the same
            ' user, menu and timestamp text produce the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Function to save data
    Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Saves the screen inside one read-committed transaction keyed by strUnqID and picks the
        ' work from evOprtnTag. NC and GC check that the BranchID is free, may store a pending
        ' record and create the branch. MC changes it and stores the changed screen as pending. A
        ' approves it and removes the pending record. The array returns a status in element 0 and
        ' the reply XML with appended messages in element 1. AllowOverride reaches only the
        ' duplicate check.
        Try
            tranmode1 = True
            Dim StrRet(2) As String
            Dim StrcheckID(2) As String
            Dim StRetLcl(2) As String
            Dim dschk As New DataSet
            Dim dsdetl As New DataSet
            Dim dsset As New DataSet
            Dim dsid As New DataSet
            Dim StrUsrID As String
            Dim StrLogDT As String
            Dim strBrnchId As String
            Dim strrefno As String
            Dim strLgDt As String
            Dim strScrnId As String
            Dim strFlag As String = "0"

            Dim xmlstr As String
            Dim dsdraft As New DataSet
            ' Reset on each call so a rollback decision from an earlier request on this instance
            ' does not carry over; only the failure paths below set it to "0".
            StrCommitFld = "-1"
            ' Must come before FuncCreateConnection below, since it sets strconn, strUnqID and
            ' strOPRTN.
            FnAssgnEvToStr(strXml, ColnEntVar, ds) 'ds = Screen OUTPUT dataset
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema) 'dsRtn = Screen INPUTDETAIL in its original structure

            strLgDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLgDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' BranchID in the first row of the input's first table serves as pending-record key,
            ' duplicate-check id and display text; an input with no rows raises an exception here.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BranchID")
            strSlNo = dsRtn.Tables(0).Rows(0).Item("BranchID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("BranchID")
            ' Opened before branching so every path below, including an unrecognised tag, runs
            ' inside the transaction that the Finally block ends.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.eReadCommitted)

            ' Menu and user are read again from the environment entries; _ParentMnuId gates and
            ' keys the pending record in the NC and GC path.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                'For checking the Branch Code alreay exist
                xmlstr = objTDll.FnDSToXML(dsRtn)

                ' Func_sCheckUsrId returns an empty string when the BranchID is free; any other
                ' text is treated as an existing branch.
                Ret(0) = objDAL.Func_sCheckUsrId(strUnqID, strSlNo, AllowOverride)
                If Ret(0) <> "" Then
                    '31.Error desc: Already exist
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "Branch ID Already Exist", "")
                    ' On a duplicate, element 0 is left unset and the reply carries the P031
                    ' message; StrCommitFld is not changed.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                Else
                    StrRet(0) = "-1"
                End If

                ' The same serialized input goes to both the pending record and FunBranchCreation,
                ' so both see identical XML.
                xmlstr = objTDll.FnDSToXML(dsRtn)

                ' The pending-approval record is inserted only when the lookup returns "0". This
                ' keeps a second pending entry for the same menu and BranchID from being written
                ' on a repeated save. No pending record is written when evMnuId is empty.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLgDt, xmlstr)
                    End If
                End If

                ' dsdraft receives a fresh parse of the request and is passed to FunBranchCreation
                ' alongside the XML text.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsdraft, strerrmsg, _ScrXmlSchema)

                ' A successful create returns status "-1" with P020 text. Otherwise status "0" is
                ' returned with P006 text under code P020, and the transaction is rolled back when
                ' the method ends.
                strLclRet = objDAL.FunBranchCreation(xmlstr, strUnqID, dsdraft)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    StrCommitFld = "0"
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet


            ElseIf strOPRTN = "MC" Then
                ' The change path serializes the input dataset for FuncCRT_smodUser and reads
                ' BranchID into strSlNo again.
                xmlstr = objTDll.FnDSToXML(dsRtn)
                strSlNo = dsRtn.Tables(0).Rows(0).Item("BranchID")
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsdraft, strerrmsg, _ScrXmlSchema)
                StRetLcl = objDAL.FuncCRT_smodUser(xmlstr, strUnqID)
                ' In this path a "-1" from FuncCRT_smodUser leads to E001: StrCommitFld becomes
                ' "0" so Finally rolls back, and the reply returns status "0".
                If StRetLcl(0) = "-1" Then
                    strMsgID = "E001"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StRetLcl(0) = "0"
                    StRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StRetLcl
                Else
                    ' Any other status appends P001 and continues to store the pending copy below.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"))
                    StRetLcl(0) = "-1"
                End If

                ' The pending copy is the output dataset ds from FnAssgnEvToStr, keyed by evMnuId,
                ' BranchID and evBrId, with an empty display field.
                strScrChangXML = objTDll.FnDSToXML(ds)
                ' The pending record is written only when FuncCRT_smodUser marked the branch. StrRet
                ' is replaced by FnInsertUnAuth's array here, and only element 1 is overwritten next.
                StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrBrId, "", strCrtdBy, strLgDt, strScrChangXML)

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "A" Then

                Dim strMsg As String
                Dim strData As String
                strData = objTDll.FnDSToXML(dsRtn)
                Dim strPurp As String = "R"
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsdraft, strerrmsg, _ScrXmlSchema)
                ' Approval passes the serialized input and a fresh parse of the request to
                ' FuncCRT_sApproveUser.
                StRetLcl = objDAL.FuncCRT_sApproveUser(strData, strUnqID, dsdraft)

                ' As in MC, "-1" from this call leads to E001, status "0" and a rollback; any
                ' other status removes the pending record and reports P003.
                If StRetLcl(0) = "-1" Then
                    strMsgID = "E001"
                    StrCommitFld = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StRetLcl(0) = "0"
                Else
                    ' Called with the same strUnqID as the approval, so it uses this request's
                    ' connection key.
                    objDAL.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrBrId)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTheDll.FNReadResource("P003", strlang, "MSG"))
                    StRetLcl(0) = "-1"
                End If
            End If
            ' Reached by the A path and by any tag not listed above; for such a tag element 0
            ' stays unset and nothing sets StrCommitFld to "0", so Finally commits.
            StRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StRetLcl

        Catch ex As Exception
            ' Marks the transaction for rollback before the exception propagates, so Finally
            ' undoes partial writes.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld is set to "-1" at the start of this method and set to "0" when the
            ' create, change or approval fails or an exception is thrown. Otherwise this Finally
            ' takes the commit branch, including after the early Return statements.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every path, after the commit or rollback.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Collects error messages for a child approval check into strLclRet. An incoming status "0"
    ''' brings its message text in, and when StrArraychk reports "0", each error row of its XML adds
    ''' a message under that row's ERRORNO. It reads evBusnsDt and sets the shared StrBrId and
    ''' strPrdId from CUS_tCusMst and CUS_tShrAcctMst, so both tables need a first row.
    ''' </summary>
    Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim i As Integer
            Dim dsretchk As DataSet
            Dim strBusDt As String
            Dim strAcctID As String
            Dim StrArray() As String
            Dim StrArraychk(2) As String
            Dim strParamMsg As String
            strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsretchk = New Data.DataSet

            If StrArraychk(0) = "0" Then
                dsretchk = objTDll.FnXMLToDS(StrArraychk(1))
                For i = 0 To dsretchk.Tables(0).Rows.Count - 1
                    strLclRet(0) = StrArraychk(0)
                    ' The message text is looked up by the row's ERRORNO in the user's language,
                    ' then FnAssgnMsgParam combines it with the row's VALUE.
                    strerrmsg1 = objTDll.FNReadResource(dsretchk.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                    strParamMsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsretchk.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsretchk.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", strParamMsg)
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            Throw

        End Try
    End Function

    'Function to display viewonly and edit,delete screen
    Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Fills the screen for view, edit and authorise actions by evOprtnTag. M and V load the
        ' branch row and its address, N only checks that the BranchID is free, and U returns the
        ' stored pending copy. Only a connection is opened, no transaction, and Finally closes it
        ' on every path. Element 0 holds the status and element 1 the reply XML; a tag outside
        ' these four returns the parsed request as it came.
        Try
            Dim strLclRet(2) As String
            Dim dsFetch As New DataSet
            Dim dsaddrs As New DataSet
            Dim svBrId As String
            Dim strBrMngr As String
            Dim StrCheckUsr(2) As String
            Dim StrAddRet(2) As String
            Dim dsFetchsetup As DataSet
            Dim dsaccts As DataSet
            Dim dsabbrv As DataSet
            Dim dss As New DataSet
            Dim dsnew As New DataSet
            Dim dsadditm As DataSet
            Dim strCommitFlag As String
            Dim strvalue As String
            Dim oaddr As String
            Dim dsadddefRef As DataSet
            Dim dsAddrRef As DataSet

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            svBrId = dsRtn.Tables(0).Rows(0).Item("BranchID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("BranchID")

            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BranchID")

            ' HDU_PK_ID from TBLCONTROLDEF keys the pending-record lookup in the U path, so the
            ' output dataset must carry that table.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' The status is compared with the number -1, which converts its text to a number,
                ' so a non-numeric status raises an exception.
                StrRet = objDAL.FuncCRT_sModView(strUnqID, svBrId, AllowOverride)
                If StrRet(0) = -1 Then
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1))
                    ' Each TBLCONTROL field is copied from the first row of the result table named
                    ' Table; an empty result or a missing column raises an exception.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchID") = dsAdd.Tables("Table").Rows(0).Item("BrId")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchName") = dsAdd.Tables("Table").Rows(0).Item("BrName")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AlterBrID") = dsAdd.Tables("Table").Rows(0).Item("AlterBrId")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = dsAdd.Tables("Table").Rows(0).Item("BusinessDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("CBSMigDate") = dsAdd.Tables("Table").Rows(0).Item("CBSMigDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("TBAType") = dsAdd.Tables("Table").Rows(0).Item("TBAType")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrManager") = dsAdd.Tables("Table").Rows(0).Item("BrManager")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Designation") = dsAdd.Tables("Table").Rows(0).Item("Designation")
                    ' The address is fetched separately under purpose "Bran"; if that fetch fails,
                    ' ADDRESS keeps the value from the request and the load still reports success.
                    StrAddRet = objadd.FuncFetchAddDetail(strUnqID, svBrId, "Bran")
                    If StrAddRet(0) = "-1" Then
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(StrAddRet(1))
                        ' ADDRESS holds the address dataset serialized in attribute format as one
                        ' string.
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdd)
                    End If

                    StrRet(0) = "-1"
                Else
                    ' When the branch is not found, the reply carries P031 together with the
                    ' status that FuncCRT_sModView returned.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "User Not Exist", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

            ElseIf strOPRTN = "N" Then
                'For checking the Branch Code alreay exist
                Dim Ret As String
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Any non-empty result means the BranchID is already in use and P031 is returned;
                ' an empty result sets status "-1" and the request is echoed back.
                Ret = objDAL.Func_sCheckUsrId(strUnqID, svBrId, AllowOverride)
                If Ret <> "" Then
                    '31.Error desc: Already exist
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "BranchID Already Exist", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                Else
                    StrRet(0) = "-1"
                End If

            ElseIf strOPRTN = "U" Then  'For edit

                ' FnGETUnAuth looks up the pending record by HDU_PK_ID and returns its status and
                ' XML as a pair.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)

                If strLclRet(0) = "-1" Then
                    dss = objTDll.FnXMLToDS(strLclRet(1))
                    ' The pending record comes back as XML whose first row's first column is itself
                    ' the XML of the saved screen dataset, so it is decoded twice. This parse runs
                    ' only after the lookup reports success.
                    dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                    dsRtn = objTheDll.FnXMLToDS(strLclRet(1))
                    dsRtn = objTheDll.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0))
                Else
                    dsnew = dsRtn
                End If
                ' The reply is built from the pending copy in dsnew, or from the incoming screen
                ' when the lookup fails, and keeps the lookup status.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                Return strLclRet
            ElseIf strOPRTN = "V" Then  'For Authorise
                objBL.ScrXmlSchema = _ScrXmlSchema
                StrRet = objDAL.FuncCRT_sModView(strUnqID, svBrId, AllowOverride)
                If StrRet(0) = -1 Then
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1))
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchID") = dsAdd.Tables("Table").Rows(0).Item("BrId")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchName") = dsAdd.Tables("Table").Rows(0).Item("BrName")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AlterBrID") = dsAdd.Tables("Table").Rows(0).Item("AlterBrId")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = dsAdd.Tables("Table").Rows(0).Item("BusinessDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("CBSMigDate") = dsAdd.Tables("Table").Rows(0).Item("CBSMigDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("TBAType") = dsAdd.Tables("Table").Rows(0).Item("TBAType")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrManager") = dsAdd.Tables("Table").Rows(0).Item("BrManager")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Designation") = dsAdd.Tables("Table").Rows(0).Item("Designation")
                    ' Task rows for the date fields are written with IsNewDataRow True, so dsRtn must
                    ' already contain a TBLOMTASK table.
                    FnTaskGroup(dsRtn, "TTDBusnsDt", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(dsRtn, "TTDCBSMigDate", "n", "y", "y", "n", "n", Nothing, True)
                    StrAddRet = objadd.FuncFetchAddDetail(strUnqID, svBrId, "Bran")
                    If StrAddRet(0) = "-1" Then
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(StrAddRet(1))
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdd)
                    End If
                    StrRet(0) = "-1"

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P031", "Error", "User Not Exist", "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

            End If


            ' Reached by M, N and V on success and by unrecognised tags; the reply reflects dsRtn
            ' as loaded above.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw

        Finally
            ' Only the connection is closed here, since this method opens no transaction.
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Removes a branch's pending records in one read-committed transaction and returns "-1" in
    ''' element 0 when it commits or "0" when it rolls back, with the message XML in element 1. The
    ''' output dataset must hold BrId in its first table, HDU_PK_ID in TBLCONTROLDEF, BranchID,
    ''' TBLCONTROL with ScrMVal and MnuID columns, and MemLName in CUS_tCusMst; a missing one raises
    ''' an exception before the connection opens.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' True while the transaction may still be open; Finally rolls back only when an exception
        ' skipped the explicit commit or rollback below.
        Dim disp_err_msg_for_val As Boolean
        Try
            Dim StrVald(2) As String
            Dim dsVald As New DataSet
            Dim dsUpd As New DataSet
            Dim StrRetUpdtd(2) As String
            Dim strQRet As String
            Dim strLclArry(2) As String

            StrVald(0) = "-1"
            strLclArry(0) = "-1"
            dsVald = New DataSet
            strQRet = "-1"
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            'OutPut Dataset
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The pending-record key is the BranchID value. It must match the key format used
            ' when the record was stored.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BranchID")
            strTblName = ds.Tables(0).TableName

            ' Key and menu are written into TBLCONTROL before the dataset is serialized back into
            ' strXml.
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.eReadCommitted)
            ' Set right after the transaction begins, so any exception from here on is rolled back
            ' in Finally.
            disp_err_msg_for_val = True
            If strQRet = "-1" Then

                'Validation
                If StrVald(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                '++++Validation
                If StrVald(0) <> "-1" Then
                    dsVald = objTDll.FnXMLToDS(StrVald(1))
                    For IntVald = 0 To dsVald.Tables(0).Rows.Count - 1
                        strerrmsg1 = objTDll.FNReadResource(dsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        StrMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsVald.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", StrMsgParam)
                        StrVald(0) = "0"
                        StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else

                    ' FnDelUnAuthRecs removes the pending records for this menu and BranchID key.
                    ' A "-1" status keeps the commit and adds P002; anything else sets
                    ' StrCommitFld to "0", adds E001 and sets StrVald(0) to "1".
                    StrVald = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If StrVald(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrVald(0) = "-1" Then
                        If (StrVald(0) <> "-1") Then
                            StrCommitFld = "0"
                        End If
                        If StrVald(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            StrVald(0) = "-1"
                            StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrVald(1)
                            StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrVald(0) = "1"
                        StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else

                StrVald = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                If StrVald(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrVald(0) = "-1" Then
                    If (StrVald(0) <> "-1") Then
                        StrCommitFld = "0"
                    End If
                    If StrVald(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                        StrVald(0) = "-1"
                        StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrVald(1)
                        StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrVald(0) = "1"
                    StrVald(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If

            ' The commit decision, not StrVald(0), is copied into element 0, so callers see "-1"
            ' or "0" even when StrVald holds "1".
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                ' Clearing the flag keeps Finally from rolling back a transaction already ended
                ' here.
                disp_err_msg_for_val = False
                strLclArry(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                disp_err_msg_for_val = False
                strLclArry(0) = "0"
            End If
            ' Element 1 is the reply XML built from ds with the P002 or E001 message.
            strLclArry(1) = StrVald(1)
            Return strLclArry
        Catch ex As Exception
            Throw
        Finally
            If disp_err_msg_for_val = True Then
                objtxn.FuncRollbackTransaction(strUnqID)

            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsRtn As DataSet
            Dim Ret() As String
            dsRtn = New DataSet
            If Ret(0) = "-1" Then
                dsRtn = objTheDll.FnXMLToDS(Ret(1))
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsRtn.Tables(0).Rows(0).Item("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsRtn.Tables(0).Rows(0).Item("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    'List
    Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        ' Returns list items as XML for a list purpose. FnAssgnEvToStr sets the connection key and
        ' string, a connection opens, and the purpose and any parameters go to clsWELNONO's
        ' FnRtnListItem after FuncInitComp; the resulting DataSet is serialized. Only LCharge adds
        ' a parameter, @P_PrdID, and every other purpose passes empty collections. Finally closes
        ' the connection.
        Try
            Dim ColFldName As New Collection
            Dim ColValues As Collection
            ColValues = New Collection
            Dim dsList As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            ' For LCharge, strPrdId becomes "Manual" when CUS_tShrAcctMst has no rows or a null
            ' PrdID, and takes the value otherwise, so a row with PrdID "P1" sends "P1". If the
            ' table has no PrdID column, strPrdId keeps whatever an earlier call left.
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Names and values are paired by position, so each name and its value must be
                ' added in the same order.
                ColFldName.Add("@P_PrdID")
                ColValues.Add(strPrdId)
            End If
            ' FuncInitComp is called on the shared clsWELNONO instance before every list fetch.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColValues, ColFldName)
            ' DsObj is a class field, so the list result stays on the instance after this method
            ' returns.
            strxml = objTDll.FnDSToXML(DsObj)
            Return strxml
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    'Procedure to call the events from UI
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' Handles a screen control event by control name. A ConstCode entry, a customer type
        ' change or a product id entry rebuilds TBLOMTASK rows that show, hide or lock dependent
        ' controls, and the else branches add a V002 message naming the field's caption. The reply
        ' is the class-level strLclRet, with status in element 0 and XML from dsRtn in element 1.
        ' The request must carry CUS_tCusMst with BrID, ConstCode and CustomerType, and
        ' CUS_tShrAcctMst with PrdID, each with a first row.
        Try
            Dim strEvRet(2) As String
            strEvRet(0) = "0"
            Dim xmldoc As String
            Dim ds As New DataSet
            Dim dsret As DataSet
            Dim dsRtn As New DataSet
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            Dim strConstCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strConstCode <> "" AndAlso ctrlname = "TXTConstCode" Then
                If strLclRet(0) = "-1" Then
                    ds = objTDll.FnXMLToDS(strLclRet(1))
                    Dim strCons As String
                    ' ConstType "Individual" maps to "I" and every other value to "O"; Fntask uses
                    ' that code to pick the layout of the dependent controls.
                    If ds.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCons = "I"
                    Else
                        strCons = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = ds.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember drops and rebuilds TBLOMTASK, so it must run before Fntask; in
                    ' the reverse order Fntask's rows would be discarded. For a CustomerType other
                    ' than Member or Non Member the table is not rebuilt, and Fntask appends to
                    ' the one from the request.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", strCons)

                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' The caption for CUS_tCusMst.ConstCode is read from ScrXmlCaption, so that
                    ' property must be set for the message to name the field.
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgID = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' A customer type change always uses the individual layout, strCons "I", for the
            ' dependent controls.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                Fntask(dsRtn, "", "I")
            End If
            If Not strPrdId = "" And ctrlname = "TXTPrdID" Then
                If strLclRet(0) = "-1" Then
                    dsret = New DataSet
                    If dsret.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsret.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsret.Tables(0).Rows(0).Item("PrdShrtDesc")
                        Dim strCons As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn")
                        If strCons = "Individual" Then
                            strCons = "I"
                        Else
                            strCons = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", strCons)
                    End If

                    ' The ChargeID rows are appended to the existing ChargeId value with "|"
                    ' between them and none after the last: rows C1, C2 and C3 add "C1|C2|C3".
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    '"Product Code does not exist"
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgID = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' The reply is built from dsRtn after all task rows have been added, so the screen
            ' receives them in the order they were written.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim blnTask As Boolean
        Try
            blnTask = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' TBLOMTASK must already exist, because each FnTaskGroup call looks it up by name.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)

                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)

                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)

                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)

                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills rows for the member-detail controls by customer
    ''' type: Mem shows them, NonMem hides 11 of them with ROWHIDE y, and any other value leaves
    ''' only the new, nearly empty table. Mode U or H makes the Mem layout read-only. Under Mem, the
    ''' repatriation controls follow CUS_tShrAcctMst.WhetherRepatriate: "Yes" shows them and any
    ''' other value hides them. Callers adding their own task rows must call this first.
    ''' </summary>
    Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim blnTask As Boolean
        Dim dclColl As System.Data.DataColumnCollection
        Dim drNew As DataRow
        Try
            blnTask = False

            ' DataTableCollection.Remove by name raises ArgumentException when the table is
            ' absent, so the dataset must already hold TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' One blank row is added before the columns exist. FnTaskGroup with IsNewDataRow True
            ' then writes after it: with 1 row, TaskRow becomes 0 + 1 = 1, 1 <= 1 appends a row,
            ' and the first control lands at index 1, leaving row 0 null in every column.
            drNew = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(drNew)

            dclColl = ds.Tables("TBLOMTASK").Columns
            With dclColl
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            Dim strCustyp As String = ""
            If strCusType = "Mem" Then
                strCustyp = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then
                strCustyp = "HideMemDet"
            Else
                strCustyp = ""
            End If


            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strCustyp = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' WhetherRepatriate is compared as text, so CUS_tShrAcctMst needs a first row
                    ' with that column.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)

                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If
                Else

                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)

                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)

                    Else
                        ' In edit mode the hidden repatriation controls stay enabled but invisible
                        ' with ROWHIDE y, whereas the read-only branch also disables them.
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If
                End If


            ElseIf strCustyp = "HideMemDet" Then

                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and to objBL before lookups; it must be set
    ''' before the entry methods run.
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
    ''' Caption document read by FnReadCaption when FnCallFrmUIEvent builds a V002 message.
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
    ''' Returns the next value of the sequence named by Purpose. When GetCurrentValue gives an empty
    ''' string, the sequence is first set up through InitializeSeqProperties and the next value is
    ''' taken with the prefix and suffix; otherwise it is taken with strlocation instead. Either way
    ''' the result XML is parsed and the Value column of its first row is returned, so an empty
    ''' result raises an exception.
    ''' </summary>
    Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim t As String
            Dim strRestartOn As String
            With objseq
                strRestartOn = .GetCurrentValue(strUnqID, Purpose)
                If strRestartOn = "" Then
                    .InitializeSeqProperties(strUnqID, _
                                     Purpose, _
                                     1, _
                                     1, _
                                     "", _
                                     "", _
                                     1, "", "", "", "", 0)
                    t = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(t).Tables(0).Rows(0).Item("Value")
                Else
                    t = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(t).Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes one control's display flags into TBLOMTASK. With IsNewDataRow True a row is appended
    ''' at index Count and written; otherwise the last existing row is overwritten, and an empty
    ''' table gives index -1, which raises an exception. A flag left as Nothing is stored as an
    ''' empty string. Example: on a table with 2 rows, FnTaskGroup(ds, "TTDBusnsDt", "n", "y", "y",
    ''' "n", "n", Nothing, True) adds row 2 with those five flags and an empty FOCUSTOCTRL.
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, _
                         ByVal CtlID As String, _
                         Optional ByVal yRnEnable As Char = Nothing, _
                         Optional ByVal yRnVisible As Char = Nothing, _
                         Optional ByVal yRnReadOnly As Char = Nothing, _
                         Optional ByVal yRnRowHide As Char = Nothing, _
                         Optional ByVal yRnClearCtl As Char = Nothing, _
                         Optional ByVal FocusToCtlID As String = Nothing, _
                         Optional ByVal IsNewDataRow As Boolean = False)

        Try

            Dim TaskRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count() - 1

            If IsNewDataRow = True Then
                TaskRow = TaskRow + 1
                ' TaskRow equals the current row count here, so this test always passes and each
                ' new-row call appends exactly one row.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= TaskRow Then
                    Dim drNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("CTLID") = CtlID
            ' An omitted Char parameter is ChrW(0), which equals Nothing in this comparison, so an
            ' explicit ChrW(0) is also stored as "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("CLEARCTL") = ""
            End If
            ' VB treats Nothing and "" as equal in a string comparison, so both store an empty
            ' FOCUSTOCTRL.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(TaskRow).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next value of the sequence for strPurpose and branch, then records it through
    ''' SetNextValue. When SetNextValue reports Changed other than "0", its returned Value replaces
    ''' the first one. When the first result has no table or no row, no Return is reached and the
    ''' function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim strSeqValue As String
            Dim dsRet As New DataSet
            Dim dsRetX As New DataSet

            With objseq
                dsRet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID))

                'Get new value
                If dsRet.Tables.Count > 0 Then
                    If dsRet.Tables(0).Rows.Count > 0 Then
                        strSeqValue = dsRet.Tables(0).Rows(0).Item("Value")

                        'Set current value
                        dsRetX = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqValue, strPurpose, "", strBranchID))
                        ' SetNextValue's result must have a first row, or reading Changed raises
                        ' an exception.
                        If dsRetX.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strSeqValue = dsRetX.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSeqValue
                    End If
                End If

            End With

        Catch
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the next value of the sequence for strPurpose without recording it. The branch comes
    ''' from the class-level StrBrId, which an earlier call in the same request must set. The result
    ''' must contain a table; when it has no rows the function returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try
            Dim strSeqValue As String
            Dim dsRet As New DataSet
            Dim dsRetX As New DataSet

            With objseq
                dsRet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))

                'Get new value
                If dsRet.Tables(0).Rows.Count > 0 Then
                    strSeqValue = dsRet.Tables(0).Rows(0).Item("Value")
                    Return strSeqValue
                End If

            End With
        Catch
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Stamps approval and audit columns onto the ITEMDET table of an address XML and returns it in
    ''' attribute format. For NC and GC, FnChkApprv status "0" marks the item approved by "Auto" at
    ''' AccessdDt, and any other status leaves it pending with SENDTOEDIT Y. MC records modifier and
    ''' date. A marks it approved either way, stamping approver and date only on status "0".
    ''' PURPOSE, ID and SUBID are set for NC, GC and A, and CRTDBY and CRTDDT for every tag.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, _
                                 ByVal SubID As String, ByVal strAddsXml As String, _
                                 ByVal AccessdDt As String, ByVal AccessdBy As String, _
                                 ByVal Oprtn As String) As String
        Try
            Dim DsAddsDet As New DataSet
            Dim StrApprovals(2) As String
            Dim dradd As DataRow
            Dim dtaddsdet As New DataTable
            Dim strAddsRet As String

            DsAddsDet = objTDll.FnXMLToDS(strAddsXml)

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrApprovals = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrApprovals(0) = "0" Then
                    FnAssignToDS(DsAddsDet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAddsDet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values add the column but write nothing, because FnAssignToDS skips ""
                    ' values, so these columns stay null.
                    FnAssignToDS(DsAddsDet, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(DsAddsDet, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAddsDet, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAddsDet, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(DsAddsDet, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DsAddsDet, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrApprovals = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrApprovals(0) = "0" Then
                    FnAssignToDS(DsAddsDet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAddsDet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(DsAddsDet, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAddsDet, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(DsAddsDet, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAddsDet, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAddsDet, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(DsAddsDet, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DsAddsDet, "CRTDDT", AccessdDt, "ITEMDET")
            ' The whole dataset is serialized in attribute format, with ITEMDET carrying the
            ' stamped columns.
            strAddsRet = objTDll.FnXMLInAttrFrmt(DsAddsDet)
            Return strAddsRet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a string column on the table named TblNumber; the String indexer looks tables up by
    ''' name, so "0" is a name, not a position. A new column is added and every row receives ItmVal,
    ''' while for an existing column only the row at the class-level index inti is written. An empty
    ''' ItmVal writes nothing in either case.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, _
                         ByVal ItmName As String, _
                         ByVal ItmVal As String, _
                         Optional ByVal TblNumber As String = "0")
        Try
            Dim i1 As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i1 = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i1).Item(ItmName) = ItmVal.ToString
                    End If
                Next i1
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and writes ItmVal into its first row. The column
    ''' must not exist yet, since Columns.Add raises DuplicateNameException for an existing name,
    ''' and the table needs at least one row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, _
                         ByVal ItmName As String, _
                         ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Differs from FnAssignToDS in writing every row whether or not the column already existed.
    ''' The column is found by comparing names with =, and an empty strItmVal leaves existing values
    ''' in place.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, _
                         ByVal strItmName As String, _
                         ByVal strItmVal As String, _
                         Optional ByVal StrTblNum As String = "0")
        Dim flg As Boolean = False
        Try
            Dim iapp As Integer
            For iapp = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(iapp).ColumnName = strItmName Then
                    flg = True
                    Exit For
                End If
            Next
            If Not flg Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            ' Example: for a table with 3 rows, strItmVal "Y" sets all three rows to "Y".
            For iapp = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(iapp).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
