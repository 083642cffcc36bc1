' Handles a screen for reversing NACH records: it fetches candidate records, saves a reversal,
' deletes, initialises the page and answers button events. Each public entry parses the screen's
' XML message into an event collection and a dataset, then opens a connection keyed by an id built
' from user, screen and timestamp. It then calls the data-access or validation objects and returns
' a string array whose element 0 is a status, with "-1" taken as success, and whose element 1 is
' the response XML. FnAssgnEvToStr fills shared fields such as mode, id, connection string and
' screen values, which FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent read afterwards, so it
' must run before they connect. FnSetToDB reads its header separately through HeaderCol and
' DetailDs.
Imports WELNONO.SysAdmin_NACH, WELNONOFRW.FRW.TTXMLMessage, WELNONO.DAL_WELNONO, WELNONO.DAL_frmCR, TTDataAccess.FRW.TTDataAccess, WELNONO.WELNONOGEN, WELNONO.BL_WELNONO, WELNONOFRW.FRW.TTDeveloper, WELNONOFRW.FRW.TTDraft, WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.BL_NACH
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation


Namespace OM_LOANS
Public Class OM_NACHReversal
    ''' <summary>
    ''' Message accumulator for the response XML. Each append is stored back into this field, so
    ''' messages from one call stay for later calls on the same instance; only the
    ''' validation-failure branch of FnSetToDB replaces it outright.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema, _ScrXmlCaption As String
#Region "Declarations"
    Private strscreenxml, strconn As String
    Private strunqid As String
    ''' <summary>
    ''' Three-slot result array used by FnCallFrmUIEvent. Because it is a field, a call that matches
    ''' no control returns whatever status an earlier call left in slot 0.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft, strstatus As String
    ''' <summary>
    ''' StrLclRet is a field, so in FnDeleteFrmDB outside delete mode it still holds values from an
    ''' earlier call on this instance.
    ''' </summary>
    Private StrLclRet(2) As String, StrLclBR(2) As String
    Private strmode As String
    Private strCrtdBy, strDtTime, strScrChangXML As String
    Private strScrMVal, strScrID, strUsrID, strKyFlds As String
    Private strPKID, strTblName, strid As String
    Private strMsgID, strlinkid, stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag, strMnuID As String
    Private dsnew As New DataSet
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' While True, the Finally block in FnDeleteFrmDB rolls back the open transaction.
    ''' </summary>
    Private TxnFlag As Boolean
    Private colnEntVar() As Collection
    Private StrMsgParam As String
    Private strerrmsg1, strBrID, strPrdID, strAcctID, strmsgparam1, strmsgparam2 As String, strerrmsgBR As String
    Private strxml, strxml2 As String
    Private strScrMnVal As String
    Private strlogtime As String
    Private strLang As String = "en-US"
    Private StrTxnFlg As String = "N"
    Private StrRptCode, StrOption, StrCtdBy, StrCtdDt, Operation, UniqueId, ConStr As String
    Dim objdal As New DAL_NACHReversal
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objDB As New DAComCon
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    Dim objDATxn As New DAComCon
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_NACHReversal
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objbr As New ClsBRValidation
    Dim objBbkConfig As New CBS_Config
    Dim objTDll As New StrManip
#End Region

    ''' <summary>
    ''' Filled only by FnSetToDB, which parses the header into HeaderCol and the screen tables into
    ''' DetailDs instead of using colnEntVar and dsobj.
    ''' </summary>
    Private HeaderCol() As Collection
    Private DetailDs As New DataSet

    ''' <summary>
    ''' Add mode ("N") runs record validation and, if it passes, fetches NACH records using the
    ''' filters from the SAM_tClaim row. Any other mode skips the Select entirely and returns an
    ''' empty three-slot array. The connection is closed in Finally even when an exception is
    ''' rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strBrCode, strfromdt, strtodt, strtxntype, strNoPrint, strPrdCode, strAcctCode As String
        Try
            Dim strRetArr(2) As String
            Dim strRolSpnBld As String
            ' Must come first: it sets strmode, strunqid and strconn, which the next lines depend
            ' on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N" ' Add Mode
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    ' The business layer needs the schema and caption before it validates, so they
                    ' are copied across first.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    strRetArr = StrLclRet
                    ' strscreenxml was produced by FnAssgnEvToStr from the parsed dataset; it is
                    ' reparsed here so the filter row can be read by column name.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    If StrLclRet(0) = "-1" Then
                        ' Every filter is read from row 0 of SAM_tClaim, so the screen must send
                        ' that table with at least one row and these columns.
                        strBrCode = ds.Tables("SAM_tClaim").Rows(0)("Brid").ToString()
                        strfromdt = ds.Tables("SAM_tClaim").Rows(0)("Fromdate").ToString()
                        strtodt = ds.Tables("SAM_tClaim").Rows(0)("Todate").ToString()
                        strtxntype = ds.Tables("SAM_tClaim").Rows(0)("Txntype").ToString()
                        strNoPrint = ds.Tables("SAM_tClaim").Rows(0)("TotNoPrint").ToString()
                        strPrdCode = ds.Tables("SAM_tClaim").Rows(0)("PRDID").ToString()
                        strAcctCode = ds.Tables("SAM_tClaim").Rows(0)("AcctID").ToString()
                        strRetArr = objdal.FnFetchNACHRecords(strunqid, strBrCode, strfromdt, strtodt, strtxntype, strNoPrint, strPrdCode, strAcctCode)
                        ' Slot 2 keeps the fetched records from the data layer, while slot 1 is
                        ' rebuilt as the response XML. The second assignment below, using
                        ' StrErrMsg, is the one that remains.
                        strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                        strRetArr(0) = "-1"
                        strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ' An empty serialized dataset means no records matched. That case is
                        ' answered with the V017 validation message and status "1", just like a
                        ' failed record validation.
                        If strRetArr(2) = "<NewDataSet />" Then
                            strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            strRetArr(0) = "1"
                            strRetArr(1) = XMLStr
                        End If
                    Else
                        ' Reached when record validation does not return "-1". Its own message is
                        ' not passed on; the response carries V017 instead.
                        strerrmsg1 = objthedll.FNReadResource("V017", strLang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", strerrmsg1, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strRetArr(0) = "1"
                        strRetArr(1) = XMLStr
                    End If

            End Select
            Return strRetArr

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence generator for the next value for a purpose and branch and returns the
    ''' Value column of the first row. When the result has no rows it exits without assigning, so
    ''' the Object return is Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim autono As String
            Dim ds As New DataSet
            Dim DSCom As New DataSet
            Dim COMXML As String
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If ds.Tables(0).Rows.Count > 0 Then
                COMXML = ds.Tables(0).Rows(0).Item("Value")
            Else
                Exit Function
            End If
            FnGetAutoNum = COMXML
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value and then writes it back through SetNextValue. If the generator
    ''' reports Changed other than "0", the value it returns replaces the one read. For example,
    ''' reading "41" and getting back Changed "1" with Value "42" yields "42". If there are no
    ''' tables or no rows, the result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim CheckValue As String
            Dim ds As New DataSet
            Dim DSCom As New DataSet
            Dim COMXML As String
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    CheckValue = ds.Tables(0).Rows(0).Item("Value")
                    DSCom = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, CheckValue, strPurpose, "", strBrID), "")
                    If DSCom.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        CheckValue = DSCom.Tables(0).Rows(0).Item("Value")
                    End If
                    COMXML = CheckValue
                    FnSetAutoNum = COMXML
                    Exit Function
                End If
            Else
                Exit Function
            End If
        Catch ex As Exception
            Throw

        Finally
        End Try
    End Function
    ''' <summary>
    ''' Handles only operation tag "C". The header comes from HeaderCol, the connection id is
    ''' screen, user and timestamp joined (for example "S1", "U7", "T9" give "S1U7T9"), and the
    ''' connection string comes from objBbkConfig. For any other tag the Try block ends without a
    ''' Return, so the caller gets Nothing. The connection is closed in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRetArr(3) As String
            Dim strResult(3) As String
            Dim CID(2) As String
            Dim dsbr As New DataSet
            Dim colHdr As New Collection
            Dim colDtl As New Collection
            Dim strNarration As String = ""
            Dim ArrRetScrData(3) As String
            Dim dsChk As New DataSet
            Dim dsRes As New DataSet
            Dim lsstrxml2 As String

            objxmlmsg.FuncGetXMLString(strxml, HeaderCol, DetailDs, StrErrMsg, "")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evScrId")
            StrCtdBy = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrId")
            StrCtdDt = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evDateTime")
            Operation = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evOprtnTag")
            strLang = objWELNONOGEN.FnRtnEntColValue(HeaderCol, "evUsrBrwLang")
            UniqueId = strScrID & StrCtdBy & StrCtdDt
            ConStr = objBbkConfig.GetCnStr

            objDB.FuncCreateConnection(UniqueId, ConStr)

            strResult(0) = "-1"
            If Operation = "C" Then
                ' Business-rule validation takes the payload under a single ROOTNODE root.
                strxml = "<ROOTNODE>" & strxml & "</ROOTNODE>"

                'Calling BR Validations
                strRetArr = objbr.FnBrValidation(strMnuID, strxml, "E", UniqueId, strLang, AllowOverride, ScrXmlCaption, "", "", "", "")

                ' Only a "-1" from validation leads to a save.
                If strRetArr(0) = "-1" Then
                    ' The three control tables are dropped so that only screen data is serialized
                    ' for FnSaveReversal. DataTableCollection.Remove throws if any of them is
                    ' missing, so the screen must always send all three.
                    DetailDs.Tables.Remove("TBLCONTROLDEF")
                    DetailDs.Tables.Remove("TBLCONTROL")
                    DetailDs.Tables.Remove("TBLOMTASK")
                    lsstrxml2 = objthedll.FnDSToXML(DetailDs)
                    strxml = "<ROOTNODE>" & lsstrxml2 & "</ROOTNODE>"
                    strRetArr = objdal.FnSaveReversal(UniqueId, strxml, StrCtdBy, StrCtdDt)
                    ' The P006 message text is taken from slot 2 of the save result, not from the
                    ' resource file.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", strRetArr(2), "")
                Else
                    ' A failed validation returns status "0" and uses the validator's slot 1 as
                    ' the whole message block.
                    strRetArr(0) = "0"
                    StrErrMsg = strRetArr(1)
                End If
                ' The response is rebuilt from DetailDs. After a save, the control tables are
                ' already gone from it.
                strRetArr(1) = objxmlmsg.FuncSetXMLString(HeaderCol, DetailDs, StrErrMsg)
                Return strRetArr
            End If

        Catch ex As Exception
            Throw
        Finally
            objDB.FuncCloseConnection(UniqueId)
        End Try
    End Function
    ''' <summary>
    ''' Scans the tables for the first one whose name matches exactly and returns the field from its
    ''' first row, turning blank or whitespace-only values into "". If no table matches, the loop
    ''' ends and the Object result is Nothing; an empty matching table throws on Rows(0).
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim fldValue As Object
            Dim Tcnt As Integer
            'Loop for number of tables
            For Tcnt = 0 To Ds.Tables.Count - 1
                If Ds.Tables(Tcnt).TableName = TableName Then
                    fldValue = Ds.Tables(Tcnt).Rows(0).Item(FieldName)

                    If Len(Trim(fldValue)) = 0 Then
                        fldValue = ""
                    End If
                    Return fldValue
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Delete mode ("D") removes the record inside a ReadCommitted transaction, using the
    ''' OprBrID|Brid key held in strScrMVal. Other modes touch no data and only rebuild the
    ''' response. AssetCode is read before the mode check, so the table named by strTblName must
    ''' carry that column in every mode.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim strTxt As String
        Dim StrRetArr(2) As String

        Dim flterr As Boolean = False
        Try
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            Dim AsstCode As String = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            Dim strDelFlag As String

            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The Finally rolls back whenever this flag is True, so it is set as soon as the
                ' transaction begins.
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                strTxt = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = ScrXmlSchema
                strDelFlag = "Y"
                ' CStr(flterr) passes the text "False" as the last argument.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strDelFlag, CStr(flterr))
                ' If the delete does not return "-1", no commit happens here and TxnFlag stays
                ' True, so the Finally block rolls the transaction back.
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                End If
            End If
            ' Runs in every mode, so the returned slot 1 always carries the current StrErrMsg.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRetArr(1) = StrLclRet(1)
            StrRetArr(0) = StrLclRet(0)
            Return StrRetArr

        Catch ex As Exception
            ' Any exception is passed on to the caller. The Finally still
            ' runs first.
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
                TxnFlag = False
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
rslt1:
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it on the first row. Adding a
    ''' column name that already exists throws, so each name can be added only once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            'Adding a column with the Given Column Name and Type
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            'Assigning the given Value to the Newly Added column
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Schema used when parsing incoming screen XML; it is also handed to the business and data
    ''' layers before their calls.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Parent screen values are only stored and returned here; no method shown reads them.
    ''' </summary>
    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String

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
    ''' Parses the screen message and loads the shared fields that the other entries depend on. The
    ''' parsed dataset is assigned through DS, so callers passing dsobj get a new dataset, and the
    ''' event collection is written into the class field colnEntVar. The first table of ds1 must
    ''' carry all the ev* columns read below.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim ds1 As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, ScrXmlSchema)
            ' A second parse yields ds1, whose first table holds the event header values read
            ' next.
            objxmlmsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
            strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
            strmode = ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = ds1.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = ds1.Tables(0).Rows(0).Item("evDateTime")
            strLang = ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' Assumes the data table is at index 1 and the branch table at index 0; their names
            ' are reused for lookups below.
            strTblName = DS.Tables(1).TableName
            Dim strTblName1 As String = DS.Tables(0).TableName


            ' The connection id joins user, screen and timestamp in that order, which differs from
            ' FnSetToDB's order.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' Builds the screen key as operating branch, a bar, then branch, so OprBrID "101" and
            ' Brid "205" give "101|205".
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("OprBrID") + "|" + DS.Tables(strTblName1).Rows(0).Item("Brid")
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Requires a TBLCONTROLDEF table with an HDU_PK_ID value in its first row.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = ds1.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value without reserving it. With no rows it exits early and
    ''' returns Nothing; with no tables it skips the checks and assigns the still-empty COMXML,
    ''' which also gives Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim autono As String
            Dim ds As New DataSet
            Dim DSCom As New DataSet
            Dim COMXML As String
            ds = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    COMXML = ds.Tables(0).Rows(0).Item("Value")
                Else
                    Exit Function
                End If
            End If
            FuncGenCode = COMXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a purpose as XML, using the strunqid set by an earlier FnAssgnEvToStr
    ''' on this instance. The strxml argument is not read.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet

            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Writes strCurVal to the sequence generator and returns the generator's Value when it reports
    ''' Changed other than "0"; otherwise it returns strCurVal unchanged.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim ds As New DataSet
            Dim DSCom As New DataSet
            Dim COMXML As String
            DSCom = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If DSCom.Tables(0).Rows(0).Item("Changed") <> "0" Then
                COMXML = DSCom.Tables(0).Rows(0).Item("Value")
            Else
                COMXML = strCurVal
            End If
            FuncGenCodeChk = COMXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares the first screen load by setting the operating branch on the control row to the
    ''' user's branch from the event header, then returns "-1" with the rebuilt XML. It opens no
    ''' connection.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim strRetArr(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, ScrXmlSchema)

            ' Requires a TBLCONTROL table with at least one row and an OprBrID column in the
            ' incoming message.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strRetArr(0) = "-1"
            strRetArr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strRetArr
        Catch ex As Exception

            Throw


        End Try
    End Function

    ''' <summary>
    ''' Dispatches server clicks on the two claim-process buttons to their data-layer fetches and
    ''' reduces any status to "-1" or "0". The response XML is always rebuilt from the parsed screen
    ''' dataset, so the data layer's own slot 1 is replaced. The connection is closed in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strTxt As String
            ' Parses into the shared ds field, which supplies both the payload passed to the data
            ' layer and the final response.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
            Dim ds1, ds2, dsresult As New DataSet
            objdal.ScrXmlSchema = ScrXmlSchema
            Dim strXml As String = objthedll.FnDSToXML(ds)
            ' Single-escaped brackets are restored first, then double-escaped ones. For example,
            ' "&amp;lt;A&amp;gt;" becomes "<A>".
            strXml = strXml.Replace("&lt;", "<")
            strXml = strXml.Replace("&gt;", ">")
            strXml = strXml.Replace("&amp;gt;", ">")
            strXml = strXml.Replace("&amp;lt;", "<")
            ' Called after the payload is built so that strunqid and strconn are set before the
            ' connection opens.
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Names are compared exactly and case-sensitively; any other control or event leaves
            ' StrRet as an earlier call left it.
            If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl(strunqid, strXml)

                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If

            If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl_new(strunqid, strXml)

                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                End If
            End If

            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Caption text passed to business-rule validation and to record validation in add mode.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

End Class
End Namespace
