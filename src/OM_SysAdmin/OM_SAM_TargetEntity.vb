' Serves a screen that maintains target entity records. Each request arrives as an XML message,
' which is parsed into the shared dsOM data set and the ColnEntVar entity variables. The reply is
' a string array with the rebuilt XML in slot 1 and a status in slot 0, where "-1" means success.
' The evOprtnTag operation tag picks the path: FnFetchFrmDB loads or proposes a record, FnSetToDB
' saves, approves, rejects or drafts, and FnDeleteFrmDB deletes. The private workers commit or
' roll back on the connection their caller opened, found by the same strUnqID key.
Imports System.Data.SqlTypes
Imports TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTCollection
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace OM_SysAdmin
Public Class OM_SAM_TargetEntity

    Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New clsBL_SAM_TargetEntity
    Private objdal As New clsDAL_SAM_TargetEntity
    ''' <summary>
    ''' Holds connections and transactions looked up by a string key. Every create, begin, commit,
    ''' rollback and close in this class must pass the strUnqID built for the current request, or it
    ''' will address a different connection.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objAdds As New DAL_Address
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Set to "Y" once a connection has been opened; the catch blocks check it before rolling back
    ''' or closing.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private StrMsgParam As String
    Private strCusID, strDDCNo As String
    Private strKeyID As String
    Private strScrMVal As String
    Private ScrCaptnSchema As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private OprBrID As String
    Private strLogDt As String
    ''' <summary>
    ''' Key for objtxn, made by joining user id, menu id and log time with no separator; for example
    ''' "ab", "M5" and "T1" give "abM5T1".
    ''' </summary>
    Private strUnqID As String
    Private _ParentMnuId As String
    Private struniqueid As String
    Private strScrMnVal As String
    Private StrFldNm As String
    Private tranmode1 As Boolean
    Private strerrmsg1 As String
    ''' <summary>
    ''' Current screen data set with the tables SAM_tTargetEnt, TBLCONTROL and TBLCONTROLDEF. The
    ''' methods below refill it from the incoming XML before reading it. Whatever it holds when
    ''' FuncSetXMLString runs is what the screen receives.
    ''' </summary>
    Private dsOM As DataSet
    Private dsRes As DataSet
    Private dsAdds As DataSet
    Private _ScrXmlSchema As String
    Private passval As String
    ''' <summary>
    ''' Entity variables parsed out of each message, such as user, menu, branch and operation tag.
    ''' FnRtnEntColValue reads them, and FnChngEntColValues changes values that go back with the
    ''' reply.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ds As DataSet
    Private dsreturn As DataSet
    Private mode As String
    Private XMLSchema As String
    Private strerrmsg As String
    Private strtxnflag As String
    Private strScrChangXML As String
    Private strPKID As String
    Private strDispFlds, strconn As String
    Private StrRet(2) As String
    Private strScreen As String
    ''' <summary>
    ''' Result of the FnSetToDB branch. Because it is class-level, FnFetchRec also overwrites it
    ''' with its DeleteEnty result.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    Private strBrID As String
    Private StrScrId As String
    Private dsby As New DataSet
    Private ds1 As New DataSet
    Private dssupd As New DataSet
    Private strscreenxml As String
    Private strMsgID As String
    Private strAssetid As String
    Private KeyFieldValue As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' stroprbrid is the operating branch from evBrId, written into TBLCONTROL.OprBrID before
    ''' several replies are built.
    ''' </summary>
    Private stroprbrid, strMonth, strBusnsDt, strYear As String
    Private dsdraft As New DataSet
    Private dss As New DataSet
    Private colparam As Collection
    Private DsSel As New DataSet
    Private strlang, strDisplname, StrTargetID As String
    Private strDuration As String
    Private dsnew As New DataSet


#Region "Common Code"

    Private ReadOnly KeyField1 As String = "MnuId"
    Private _ScrXmlCaption As String

    ''' <summary>
    ''' Schema passed to FuncGetXMLString whenever a message is parsed, and copied to objBL before
    ''' key validation, so it must be set before any call.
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
    ''' Caption XML used to look up the Purpose caption for V023 messages; it is copied to objBL
    ''' together with the schema.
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
    ''' Parses the message and rebuilds it without changing any data, so a UI event always gets
    ''' status "-1" with its own screen state and any text in strerrmsg.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal allowoverride As String)
        Dim StrRetVal(2) As String
        Dim dtNext As New DataTable

        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)


        StrRetVal(0) = "-1"
        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
        Return StrRetVal

    End Function
    
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
        Try

            Dim strRetVal_InintPg(2) As String

            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            ' Both the record's BrID and the control table's OprBrID start as the branch from the
            ' request; each table must already have a first row or the indexer throws.
            dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strRetVal_InintPg(0) = "-1"
            strRetVal_InintPg(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

            Return strRetVal_InintPg

        Catch
            Throw
        End Try
    End Function


    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()

        Try
            Dim strRetVal_Fetch(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)


            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The key of a draft or pending entry comes from TBLCONTROLDEF.HDU_PK_ID; this read
            ' happens before any connection is opened.
            strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' This path takes the log time from evDateTime, while the save and delete paths use
            ' evLogDt.
            strUnqID = strUsrID + strMnuID + strLogDt

            strRetVal_Fetch(0) = "-1"
            strRetVal_Fetch(1) = strerrmsg



            'Fetch from DB
            strconn = objBConfg.GetCnStr
            ' Only a connection is opened here. The reads run without the serializable transaction
            ' that FnSetToDB and FnDeleteFrmDB begin.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strTxnFlg = "Y"

            ' N proposes a new TargetID after key validation. The other listed codes load an
            ' existing record through FnView.
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A new TargetID is proposed only after objBL accepts the key fields. If
                    ' validation fails, objBL's result is returned unchanged.
                    strRetVal_Fetch = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If strRetVal_Fetch(0) = "-1" Then

                        ' FnGenID asks the TETargetID sequence for its next value and writes it
                        ' into the record before the reply is rebuilt; FnSetID confirms or
                        ' replaces it at save time.
                        dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID") = FnGenID(strUnqID, "TETargetID", strBrID)
                        strRetVal_Fetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                ' These are the same tags that FnView dispatches: V and M read the live record,
                ' while G, U and H read a stored copy.
                Case "V", "U", "M", "H", "G"
                    strRetVal_Fetch = FnView(strUnqID, XMLStr)
            End Select

            objtxn.FuncCloseConnection(strUnqID)
            Return strRetVal_Fetch

        Catch
            If strTxnFlg = "Y" Then objtxn.FuncCloseConnection(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of a named sequence. GetNextValue returns XML whose first table's first
    ''' row carries a Value column. If the XML yields no table or no row, the function falls through
    ''' and returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsGenID As New DataSet
            Dim dsParam As New DataSet


            dsGenID = objTTDepr.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose))
            If dsGenID.Tables.Count > 0 Then
                If dsGenID.Tables(0).Rows.Count > 0 Then
                    Dim strNextID As String = dsGenID.Tables(0).Rows(0).Item("Value")
                    Return strNextID
                End If
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Confirms a proposed id against the TETargetID sequence at save time. When the reply row's
    ''' Changed column is not "0", the sequence's Value replaces the proposal; otherwise the
    ''' proposal stands. For example, Changed "1" with Value "X2" turns "X1" into "X2", and Changed
    ''' "0" keeps "X1". As a side effect, the record's current TargetID is stored in StrTargetID.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String

        Try

            Dim dtResult As New DataSet
            Dim dsResult As New DataSet

            strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrId")
            StrTargetID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

            strconn = objBConfg.GetCnStr

            dsResult = objTTDepr.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, _
                                            "TETargetID", "", ""))
            If dsResult.Tables(0).Rows(0).Item("Changed") <> "0" Then
                Return dsResult.Tables(0).Rows(0).Item("Value")
            Else
                Return strCurVal
            End If

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Entry point for every save-type operation tag. It parses the message, opens a connection and
    ''' a serializable transaction on strUnqID, and dispatches on the tag. The worker reached
    ''' through FnConfirm or FnSetDraft commits or rolls back; this method only closes the
    ''' connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim strRetVal_SetToDB(2) As String
            Dim strTargetID, strBrID, strMonth, strYear, Purpose, strDuration As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)


            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strUnqID = strUsrID + strMnuID + strLogDt
            strDisplname = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Purpose")
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"


            Select Case strOPRTN

                ' NC and GC both create a record, and GC also removes its draft in FnInsTargetEnt.
                ' The proposed TargetID is confirmed against the sequence before the fields are
                ' checked, so the stored id is the one the sequence accepted.
                Case "NC", "GC"
                    'Populating the Srl in the ID field(Masked Controls) 
                    dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID") = FnSetID(strUnqID, _
                        dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID"), "TETargetID", strBrID)

                    strTargetID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

                    strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrID")
                    strMonth = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Month")

                    strYear = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Year")
                    Purpose = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Purpose")
                    strDuration = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("FreqOption")

                    ' The DAL checks branch, month, year, purpose and frequency for an insert. Its
                    ' status is compared numerically with 0, so "0" proceeds to FnConfirm and any
                    ' other numeric code is reported as V023.
                    strRetVal_SetToDB = objdal.FnValidCheckFieldsForInsert(strUnqID, strBrID, strMonth, strYear, Purpose, strDuration)


                    If strRetVal_SetToDB(0) = 0 Then

                        StrLclRet = FnConfirm(strUnqID, XMLStr, allowoverride)

                    Else
                        ' The V023 text is filled with the Purpose field's caption through
                        ' FnAssgnMsgParam. Status "0" is returned without any database write.
                        StrFldNm = "Purpose"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tTargetEnt", StrFldNm)
                        strerrmsg1 = objTTDepr.FNReadResource("V023", strlang, "MSG")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", _
                                   "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If

                ' Modification runs the modify check, which also receives TargetID; its outcome is
                ' handled exactly as for NC and GC.
                Case "MC"
                    strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrID")
                    strMonth = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Month")

                    strYear = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Year")
                    Purpose = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Purpose")
                    strTargetID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")
                    strDuration = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("FreqOption")
                    strRetVal_SetToDB = objdal.FnValidCheckFieldsForModify(strUnqID, strBrID, strMonth, strYear, Purpose, strTargetID, strDuration)

                    If strRetVal_SetToDB(0) = 0 Then

                        StrLclRet = FnConfirm(strUnqID, XMLStr, allowoverride)
                    Else
                        StrFldNm = "Purpose"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tTargetEnt", StrFldNm)
                        strerrmsg1 = objTTDepr.FNReadResource("V023", strlang, "MSG")
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V023", _
                                   "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If
                ' Approval and rejection skip field validation and go straight to FnConfirm.
                Case "A", "R"

                    StrLclRet = FnConfirm(strUnqID, XMLStr, allowoverride)


                ' NF and GF save the screen as a draft instead of writing the main record.
                Case "NF", "GF"
                    StrLclRet = FnSetDraft(strUnqID, XMLStr)

            End Select
            objtxn.FuncCloseConnection(strUnqID)
            Return StrLclRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the record inside a serializable transaction. objBL revalidates the key fields, and
    ''' the DAL update call with AllowOverride False does the write. Only when both return "-1" are
    ''' the record's unauthorized entries removed and the transaction committed. Any other outcome
    ''' rolls back and returns "0".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim strRetValDelDB(2) As String
            Dim StrRetVal(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            StrScrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strconn = objBConfg.GetCnStr

            strUnqID = strUsrID + strMnuID + strLogDt

            ' TargetID selects the unauthorized entries that FnDelUnAuthRecs removes after a
            ' successful delete.
            Dim strScrMVal1 As String = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption
            strRetValDelDB = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

            If strRetValDelDB(0) = "-1" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strRetValDelDB = objdal.FnsUpdInsTargetEnt(strUnqID, XMLStr, False)
                If strRetValDelDB(0) = "-1" Then
                    ' On success, the DAL's message becomes strerrmsg, so it appears in the
                    ' rebuilt XML.
                    strerrmsg = strRetValDelDB(1)
                    objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal1, stroprbrid)
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRetVal(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    StrRetVal(0) = "0"
                End If
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                StrRetVal(0) = "0"
            End If
            ' The reply is built from dsOM whatever the outcome; only slot 0 tells success from
            ' failure.
            strRetValDelDB(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

            StrRetVal(1) = strRetValDelDB(1)
            Return StrRetVal

        Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns the list items for the given purpose as XML and replaces dsOM with that list data.
    ''' The menu and branch ids are added to valueColl in the same order as their names p_MnuID and
    ''' p_BrID in paramColl, so the two collections pair up by position.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try

            'XML retrieval 
            dsOM = New DataSet
            Dim valueColl As New Collection
            Dim paramColl As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID + strMnuID + strLogDt
            'For items parameter
            valueColl.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
            valueColl.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
            paramColl.Add("p_MnuID")
            paramColl.Add("p_BrID")

            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, valueColl, paramColl)

            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function


#Region "PrivateFunction"



    ''' <summary>
    ''' Writes a new record (NC, GC) or a modified one (MC) and, when the approval rule calls for
    ''' it, queues it as unauthorized, all in the caller's transaction. The transaction is committed
    ''' when every step returns "-1" and rolled back otherwise. Audit columns are added to the copy
    ''' dsUA2, so dsOM keeps its original shape.
    ''' </summary>
    Private Function FnInsTargetEnt(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRetVal_InstTargetEnt(2) As String
        Dim StrXmlDraftStr As String
        Dim Result(2) As String
        Dim strUAXmlstr As String
        Dim StrValResult(2) As String
        Dim StrTransResult(2) As String
        Dim dsUA1 As New DataSet
        Dim dsUA2 As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            ' A copy rather than the same object: FnAssignToDS adds columns, and adding them to
            ' dsOM would change both the reply XML and the XML stored in the unauthorized queue.
            dsUA2 = dsOM.Copy


            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' If FnChkApprv returns "0", the last-approved fields get "Auto" and the log time.
                ' Otherwise they are passed as empty strings, and FnAssignToDS then adds those
                ' columns but leaves them DBNull.
                Result = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If Result(0) = "0" Then
                    FnAssignToDS(dsUA2, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsUA2, "LSTAPPRVDDT", strLogDt)

                    FnAssignToDS(dsUA2, "Approve", "N")
                    FnAssignToDS(dsUA2, "DELETED", "N")
                    FnAssignToDS(dsUA2, "Reject", "N")
                    FnAssignToDS(dsUA2, "SendtoEdit", "Y")

                    FnAssignToDS(dsUA2, "RVERSION", strLogDt)
                    FnAssignToDS(dsUA2, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsUA2, "LSTMODDT", strLogDt)

                    FnAssignToDS(dsUA2, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsUA2, "APPRVDDT", strLogDt)

                    FnAssignToDS(dsUA2, "CrtdBy", strUsrID)
                    FnAssignToDS(dsUA2, "CrtdDt", strLogDt)

                Else

                    FnAssignToDS(dsUA2, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsUA2, "LSTAPPRVDDT", "")

                    FnAssignToDS(dsUA2, "Approve", "N")
                    FnAssignToDS(dsUA2, "DELETED", "N")
                    FnAssignToDS(dsUA2, "Reject", "N")
                    FnAssignToDS(dsUA2, "SendtoEdit", "Y")

                    FnAssignToDS(dsUA2, "RVERSION", strLogDt)
                    FnAssignToDS(dsUA2, "LSTMODBY", strUsrID)
                    FnAssignToDS(dsUA2, "LSTMODDT", strLogDt)

                    FnAssignToDS(dsUA2, "APPRVDBY", strUsrID)
                    FnAssignToDS(dsUA2, "APPRVDDT", strLogDt)

                    FnAssignToDS(dsUA2, "CrtdBy", strUsrID)
                    FnAssignToDS(dsUA2, "CrtdDt", strLogDt)

                End If

                FnAssignToDS(dsUA2, "CRTDBY", strUsrID)
                FnAssignToDS(dsUA2, "CRTDDT", strLogDt)


                ' The insert receives the XML of dsUA2. Its slot 1 becomes the message text and
                ' its slot 2 is kept in StrXmlDraftStr.
                StrValResult = objdal.FnsInsTargetEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsUA2, strerrmsg), AllowOverride)
                strerrmsg = StrValResult(1)
                StrXmlDraftStr = StrValResult(2)


                ' A record created from a draft (GC) removes that draft, found by HDU_PK_ID, once
                ' the insert succeeds. The draft result replaces StrValResult, so a failed delete
                ' (status "0") appends Err007 and blocks the commit below.
                If strOPRTN = "GC" And StrValResult(0) = "-1" Then

                    StrValResult = objDrafts.FnDeleteDraft(strUnqID, strKeyID)

                    If StrValResult(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strlang, "MSG"), "")
                    Else
                        StrValResult(1) = strerrmsg
                    End If
                End If

            ElseIf strOPRTN = "MC" Then

                FnAssignToDS(dsUA2, "LSTMODDT", strLogDt)
                FnAssignToDS(dsUA2, "LSTMODBY", strUsrID)

                StrValResult = objdal.FnsUpdInsTargetEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsUA2, strerrmsg), AllowOverride)
                strerrmsg = StrValResult(1)
                StrXmlDraftStr = StrValResult(2)

            End If

            If StrValResult(0) = "-1" Then
                strerrmsg = StrValResult(1)
            End If

            ' After a successful write, the approval rule is checked again. Status "-1" stores the
            ' unmodified dsOM through FnSetUnAuthorize, and a failure there appends Err009. Any
            ' other status needs no queue entry and counts as success.
            If StrValResult(0) = "-1" Then

                StrTransResult = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If StrTransResult(0) = "-1" Then
                    strUAXmlstr = objTTDepr.FnDSToXML(dsOM)
                    StrTransResult = FnSetUnAuthorize(strUAXmlstr, strUnqID, strOPRTN, OprBrID, strLogDt, strUsrID)

                    If StrTransResult(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strlang, "MSG"), "")
                    End If

                Else

                    StrTransResult(0) = "-1"

                End If
            End If

            ' If the write failed, StrTransResult was never filled and its slot 0 is Nothing, so
            ' the transaction is rolled back.
            If StrTransResult(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                strRetVal_InstTargetEnt(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                strRetVal_InstTargetEnt(0) = "0"
            End If

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID

            strRetVal_InstTargetEnt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return strRetVal_InstTargetEnt

        Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Routes a confirmed operation to its worker: NC, MC and GC go to FnInsTargetEnt, A to
    ''' FnApprove and R to FnReject. StrRetVal_Confirm is freshly declared, so its slot 0 is
    ''' Nothing, which VB compares as an empty string, and the check below is always true. A tag
    ''' outside these five returns the empty array.
    ''' </summary>
    Private Function FnConfirm(ByVal strUnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrRetVal_Confirm(2) As String
            objBL.ScrXmlSchema = _ScrXmlSchema
            objBL.ScrXmlCaption = _ScrXmlCaption

            If StrRetVal_Confirm(0) <> "0" Then
                If strOPRTN = "NC" Then

                    StrRetVal_Confirm = FnInsTargetEnt(strUnqID, XMLStr, AllowOverride)

                ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then

                    StrRetVal_Confirm = FnInsTargetEnt(strUnqID, XMLStr, AllowOverride)

                ElseIf strOPRTN = "A" Then

                    StrRetVal_Confirm = FnApprove(strUnqID, XMLStr, AllowOverride)

                ElseIf strOPRTN = "R" Then

                    StrRetVal_Confirm = FnReject(strUnqID, XMLStr, AllowOverride)

                End If

            End If

            Return StrRetVal_Confirm

        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Approves a pending record. When objUnAuth.FnApprove returns "1" with the stored entry, the
    ''' record is written to the main table here and its queue entry is deleted. The codes "2" to
    ''' "5" only pick a message and count as success. The commit or rollback happens here on the
    ''' caller's transaction.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRetVal_ApprvTargetEnt(2) As String
        Dim strUAXML As String
        Dim strBackDate As String
        Dim strPrevSpoc As String
        Dim StrValResult(2) As String
        Dim varv_source_code_desc As String
        Dim intVar As Integer
        Dim strUnAuthDs As New DataSet
        Dim strRealMainDs As New DataSet
        Dim strMainDs As New DataSet
        Dim strXMLData As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")


            strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

            'Approve the record
            strRetVal_ApprvTargetEnt = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, OprBrID, strUsrID, strLogDt)

            If strRetVal_ApprvTargetEnt(0) = "1" Then

                strUnAuthDs = objTTDepr.FnXMLToDS(strRetVal_ApprvTargetEnt(1))

                ' The queue row's first column holds the record's screen XML, and its remaining
                ' columns hold audit values.
                strRealMainDs = objTTDepr.FnXMLToDS(strUnAuthDs.Tables(0).Rows(0).Item(0))
                ' dsOM gets a copy without the audit columns, so the reply shows the record
                ' without them.
                dsOM = strRealMainDs.Copy()

                strMainDs = strRealMainDs.Copy()

                ' Columns from index 1 onward become new columns on the record, skipping column 0,
                ' which is the XML itself. For a queue row with columns XML, A and B, strMainDs
                ' gains A and B with that row's values.
                For intVar = 1 To strUnAuthDs.Tables(0).Columns.Count - 1

                    FnAssignToDS(strMainDs, strUnAuthDs.Tables(0).Columns(intVar).ToString(), strUnAuthDs.Tables(0).Rows(0).Item(intVar))

                Next

                strRetVal_ApprvTargetEnt = objdal.FnsUpdInsTargetEnt(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, strMainDs, strerrmsg), AllowOverride)
                strerrmsg = strRetVal_ApprvTargetEnt(1)

                ' The queue entry is removed only after the main table write succeeds; a failure
                ' at either step yields Err014.
                If strRetVal_ApprvTargetEnt(0) = "-1" Then
                    strRetVal_ApprvTargetEnt = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)

                    If strRetVal_ApprvTargetEnt(0) = "-1" Then

                        varv_source_code_desc = "P003"
                    Else
                        varv_source_code_desc = "Err014"
                    End If
                Else
                    varv_source_code_desc = "Err014"
                End If

            Else

                ' Codes "2" to "5" map to P003, P007, P010 and P008 and are turned into "-1" so
                ' the transaction commits. Any other code becomes Err014 and rolls back.
                If strRetVal_ApprvTargetEnt(0) = "2" Then
                    varv_source_code_desc = "P003"
                    strRetVal_ApprvTargetEnt(0) = "-1"
                ElseIf strRetVal_ApprvTargetEnt(0) = "3" Then
                    varv_source_code_desc = "P007"
                    strRetVal_ApprvTargetEnt(0) = "-1"
                ElseIf strRetVal_ApprvTargetEnt(0) = "4" Then
                    varv_source_code_desc = "P010"
                    strRetVal_ApprvTargetEnt(0) = "-1"
                ElseIf strRetVal_ApprvTargetEnt(0) = "5" Then
                    varv_source_code_desc = "P008"
                    strRetVal_ApprvTargetEnt(0) = "-1"
                Else
                    varv_source_code_desc = "Err014"
                End If

            End If

            ' The chosen message is appended under the PROCESS category whatever the outcome,
            ' including Err014.
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, varv_source_code_desc, "PROCESS", objTTDepr.FNReadResource(varv_source_code_desc, strlang, "MSG"), "")

            If strRetVal_ApprvTargetEnt(0) = "-1" Then
                StrValResult(0) = "-1"
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                StrValResult(0) = "0"
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID

            StrValResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return StrValResult

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a pending record. When objUnAuth.FnReject returns anything but "0", the original
    ''' message XML goes to the DAL update. A final "-1" appends P004 and commits; anything else,
    ''' including a "0" from FnReject, appends Err006 and rolls back.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strRetVal_RejectTargetEnt(2) As String
        Try

            Dim dsUA2 As New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")


            strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

            strRetVal_RejectTargetEnt = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, OprBrID)


            If strRetVal_RejectTargetEnt(0) <> "0" Then

                strRetVal_RejectTargetEnt = objdal.FnsUpdInsTargetEnt(strUnqID, Xmlstr, AllowOverride)

                strerrmsg = strRetVal_RejectTargetEnt(1)

            End If

            If strRetVal_RejectTargetEnt(0) = "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID

            strRetVal_RejectTargetEnt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return strRetVal_RejectTargetEnt

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the current screen as a draft in the caller's transaction. The draft's display key
    ''' joins month, year and purpose with "|", so "M", "Y" and "P" give "M|Y|P". An empty HDU_PK_ID
    ''' inserts a new draft, and a non-empty one updates that draft. Status "-1" commits with P005;
    ''' anything else rolls back with Err004.
    ''' </summary>
    Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()
        Try
            Dim StrKeyFieldValue As String
            Dim strMonth, strYear, Purpose As String
            Dim KeyFieldValue As String
            Dim strRetVal_draft(2) As String


            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            ' The draft stores the whole parsed data set, not just the entity row, so reading it
            ' back through FnChkRtnDS restores every table.
            Dim strXMLData As String = objTTDepr.FnDSToXML(dsOM)


            strMonth = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Month")
            strYear = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Year")
            Purpose = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Purpose")
            StrKeyFieldValue = strMonth + "|" + strYear + "|" + Purpose


            strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")
            KeyFieldValue = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            With objDrafts

                If KeyFieldValue = "" Then

                    strRetVal_draft = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, OprBrID, StrKeyFieldValue, strXMLData, strUsrID, strLogDt)

                Else
                    strRetVal_draft = .FnUpdateDraft(strUnqID, KeyFieldValue, StrKeyFieldValue, strXMLData, strUsrID, strLogDt)

                End If

            End With
            If strRetVal_draft(0) = "-1" Then
                Call objtxn.FuncCommitTransaction(strUnqID)
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strlang, "MSG"), "")
            Else
                Call objtxn.FuncRollbackTransaction(strUnqID)
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strlang, "MSG"), "")
            End If
            strRetVal_draft(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return strRetVal_draft
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Loads an existing record. V and M revalidate the key fields and then read the live record
    ''' through FnFetchRec, returning the validation result unchanged if it fails. G, U and H read a
    ''' stored draft, queue entry or history through FnFetchHDU.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim StrRetValView(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrRetValView = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrRetValView(0) = "-1" Then
                        StrRetValView = FnFetchRec(strUnqID, XMLStr)
                    End If

                Case "G", "U", "H"
                    StrRetValView = FnFetchHDU(strUnqID, XMLStr)
            End Select

            Return StrRetValView

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches a stored copy by its HDU_PK_ID key: G from drafts, U from the unauthorized queue, H
    ''' from history. With an empty key nothing is fetched, slot 0 stays Nothing, and the reply
    ''' carries V017.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()

        Dim StrRetValFetchHDU(2) As String
        Dim strScreenXMLData As New DataSet
        Dim dtReturnEntityDtl As DataTable
        Dim dtControl As DataTable
        Dim dtControlDef As DataTable
        Dim StrXMLMsg(2) As String
        Dim dsUA As New DataSet

        Try
            strScreenXMLData = New DataSet
            dtReturnEntityDtl = New DataTable("EntityTbl")
            dtControl = New DataTable("TBLCONTROL")
            dtControlDef = New DataTable("TBLCONTROLDEF")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrId")
            StrTargetID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

            strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            If strKeyID <> "" Then
                If strOPRTN = "G" Then

                    ' Draft and queue entries wrap the screen XML in their first cell, and
                    ' FnChkRtnDS unwraps it into dsOM.
                    StrRetValFetchHDU = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If StrRetValFetchHDU(0) = "-1" Then
                        StrRetValFetchHDU = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRetValFetchHDU(1)), XMLstr, strOPRTN)
                    End If


                ElseIf strOPRTN = "U" Then
                    StrRetValFetchHDU = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    'UnAuthorised
                    If StrRetValFetchHDU(0) = "-1" Then

                        StrRetValFetchHDU = FnChkRtnDS(objTTDepr.FnXMLToDS(StrRetValFetchHDU(1)), XMLstr, strOPRTN)
                    End If


                ElseIf strOPRTN = "H" Then

                    StrRetValFetchHDU = objdal.HistoryEnty(strUnqID, strKeyID)
                    If StrRetValFetchHDU(0) = "-1" Then
                        strScreenXMLData = objTTDepr.FnXMLToDS(StrRetValFetchHDU(1))
                        ' History rows are plain table data. The entity table is therefore swapped
                        ' for the first returned table renamed SAM_tTargetEnt, while TBLCONTROL
                        ' and TBLCONTROLDEF stay as they came with the request.
                        dsOM.Tables.Remove("sam_ttargetent")
                        dtReturnEntityDtl = strScreenXMLData.Tables(0).Copy
                        dtReturnEntityDtl.TableName = "SAM_tTargetEnt"
                        dsOM.Tables.Add(dtReturnEntityDtl)
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
                        StrRetValFetchHDU(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

                    Else
                        ' A failed history read returns status "0". Slot 1 is then rebuilt below
                        ' with V017 appended.
                        StrRetValFetchHDU(0) = "0"
                        StrRetValFetchHDU(1) = XMLstr
                    End If

                End If
            End If

            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid

            ' Every outcome other than "-1", including an empty key, appends V017 and rebuilds
            ' slot 1.
            If StrRetValFetchHDU(0) <> "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                StrRetValFetchHDU(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End If

            Return StrRetValFetchHDU

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds ItmName as a string column to the first table of DSet and fills it in every row; an
    ''' empty ItmVal leaves the column DBNull. Adding a name that already exists in that table
    ''' raises an exception, so a name can be assigned only once per data set. Nothing is returned.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For i1 As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i1).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Unwraps a stored entry whose first table's first cell is a screen XML document and makes it
    ''' the new dsOM. The stored HDU_PK_ID and OprBrID are overwritten with the current request's
    ''' values, so later saves address the same draft or queue row. An empty outer data set returns
    ''' an unfilled array, and an empty inner one returns "0".
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Dim strKeyID As String
        Dim DSApprv As New DataSet
        Dim DsResult As New DataSet
        Dim StrXMLData, StrUnapprovedXML As String
        Dim StrRetVal_ChkRtnDS(2) As String
        Dim strDelByResult(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)


            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")


            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Retrieving XMlstring from DS

                    StrXMLData = DS.Tables(0).Rows(0).Item(0)

                    'converting XML to DS
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrXMLData)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Without this step, the key and branch saved inside the snapshot
                            ' would replace the ones the screen sent.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid
                            StrRetVal_ChkRtnDS(0) = "-1"

                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")
                            strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrId")
                            strMonth = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Month")
                            strYear = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Year")
                            ' DeleteEnty, keyed by the StrTargetID the caller set from the
                            ' request, returns SendToEdit, LstModBy and LstModDt, which are pushed
                            ' into the entity variables for the screen.
                            strDelByResult = objdal.DeleteEnty(strUnqID, StrTargetID)
                            If strDelByResult(0) = "-1" Then
                                DsResult = objTTDepr.FnXMLToDS(strDelByResult(1))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsResult.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsResult.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsResult.Tables(0).Rows(0).Item("LstModDt"))
                                DsResult = Nothing
                            End If
                            StrRetVal_ChkRtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)

                        Else
                            StrRetVal_ChkRtnDS(0) = "0"
                            StrRetVal_ChkRtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        End If

                    Else
                        StrRetVal_ChkRtnDS(0) = "0"
                        StrRetVal_ChkRtnDS(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    End If

                End If


            End If
            Return StrRetVal_ChkRtnDS

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the live record for V and M. For M, a pending queue entry takes precedence: if
    ''' FnFetchFrmUnAuth finds one, that entry is shown. Otherwise SelectEnty reads the record by
    ''' TargetID. A final "-1" is success, "6" becomes P009 and anything else P019, the last two
    ''' with status "0".
    ''' </summary>
    Private Function FnFetchRec(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Dim strRetVal_FetchRec(2) As String
        Dim strFetchResult(2) As String
        Dim strUAXml As String
        Dim dtReturnEntityDtl As DataTable
        Dim dtControl As DataTable
        Dim dtControlDef As DataTable
        Dim ds As New DataSet
        Dim strScreenXMLData As New DataSet
        Dim StrReturnVal(2) As String
        Dim ValidationMsg As String
        Dim strBrID As String

        Try
            dtReturnEntityDtl = New DataTable("SAM_tTargetEnt")
            dtControl = New DataTable("TBLCONTROL")
            dtControlDef = New DataTable("TBLCONTROLDEF")
            With objdal

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
                ' strconn is the value FnFetchFrmDB set just before reaching here through FnView.
                objtxn.FuncCreateConnection(strUnqID, strconn)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

                dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = stroprbrid

                ' The control tables are copied before dsOM is rebuilt, so the request's control
                ' data survives the swap.
                dtReturnEntityDtl = dsOM.Tables("SAM_tTargetEnt").Copy()
                dtControl = dsOM.Tables("TBLCONTROL").Copy()
                dtControlDef = dsOM.Tables("TBLCONTROLDEF").Copy()


                strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrId")

                strScrMVal = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("TargetID")

                strBrID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("BrId")
                strMonth = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Month")
                strYear = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Year")

                StrTargetID = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Targetid")

                If strOPRTN = "M" Then
                    strFetchResult = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, OprBrID)
                    If strFetchResult(0) = "-1" Then
                        strFetchResult = FnChkRtnDS(objTTDepr.FnXMLToDS(strFetchResult(1)), XMLstr)
                    End If
                End If

                ' And binds tighter than Or, so this reads as (M and no queue entry) or any tag
                ' other than M. An M whose queue lookup returned "-1" or another code skips the
                ' main read and keeps that result.
                If strOPRTN = "M" And strFetchResult(0) = "0" Or strOPRTN <> "M" Then

                    strFetchResult = .SelectEnty(strUnqID, StrTargetID)
                    If strFetchResult(0) = "-1" Then
                        ds = objTTDepr.FnXMLToDS(strFetchResult(1))

                        dtReturnEntityDtl = New DataTable
                        dtReturnEntityDtl = ds.Tables(0).Copy()
                        ' The fetched table gets an empty DBrID string column and the request's
                        ' control tables, and the data set is named DETAIL before the reply is
                        ' built.
                        dtReturnEntityDtl.Columns.Add("DBrID", Type.GetType("System.String"))
                        dtReturnEntityDtl.TableName = "SAM_tTargetEnt"
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtReturnEntityDtl)
                        dsOM.Tables.Add(dtControl)
                        dsOM.Tables.Add(dtControlDef)
                        dsOM.DataSetName = "DETAIL"

                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strlang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                        StrLclRet = objdal.DeleteEnty(strUnqID, StrTargetID)

                        If StrLclRet(0) = "-1" Then
                            ds = objTDll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds.Tables(0).Rows(0).Item("LstModDt"))
                            ds = Nothing
                        End If

                        strRetVal_FetchRec(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                        strRetVal_FetchRec(0) = "-1"
                        ' A successful read returns here, and FnFetchFrmDB later closes the
                        ' connection through the shared strUnqID.
                        Return strRetVal_FetchRec
                    End If

                    If strOPRTN = "M" Or strOPRTN = "V" Then
                        If StrReturnVal(0) = "-1" Then

                            ds = objTTDepr.FnXMLToDS(StrReturnVal(1))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", ds.Tables(0).Rows(0).Item("SendToEdit"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", ds.Tables(0).Rows(0).Item("LstModBy"))
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", ds.Tables(0).Rows(0).Item("LstModDt"))

                        End If
                    End If
                    strFetchResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                End If

                If strFetchResult(0) = "-1" Then
                    strRetVal_FetchRec(0) = "-1"
                    strRetVal_FetchRec(1) = strFetchResult(1)
                ElseIf strFetchResult(0) = "6" Then
                    strRetVal_FetchRec(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strlang, "MSG"), "")
                    strRetVal_FetchRec(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                Else
                    strRetVal_FetchRec(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strlang, "MSG"), "")
                    strRetVal_FetchRec(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                End If

                dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                Return strRetVal_FetchRec


            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Places the record in the unauthorized queue under the key "month|year|purpose". For MC, an
    ''' existing entry for this menu and TargetID is updated. If none exists (status "0"), or for
    ''' any other tag, a new entry is inserted. When _ParentMnuId holds a menu id, the parent's
    ''' entry, built from _ParentXML, is inserted first if missing, and a failure there stops the
    ''' child insert. Any failed insert is reported as "0".
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Dim strMonth, strYear, Purpose As String
        Dim KeyFieldValue As String
        Dim strRetval_SetUnAuthorise(2) As String
        Dim strRetval_SetStr(2) As String

        Try
            strMonth = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Month")
            strYear = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Year")
            Purpose = dsOM.Tables("SAM_tTargetEnt").Rows(0).Item("Purpose")
            ' Uses the same month, year and purpose key format as FnSetDraft.
            KeyFieldValue = strMonth + "|" + strYear + "|" + Purpose

            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    strRetval_SetStr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    If strRetval_SetStr(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            strRetval_SetStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strRetval_SetStr(0) = "0" Then
                                strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, _ParentXML)
                                If strRetval_SetStr(0) = "-1" Then
                                    strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, strScrMVal)
                                    If strRetval_SetStr(0) <> "-1" Then
                                        strRetval_SetStr(0) = "0"
                                    End If
                                Else
                                    strRetval_SetStr(0) = "0"
                                End If
                            Else
                                strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, Xmlstr)
                                If strRetval_SetStr(0) <> "-1" Then
                                    strRetval_SetStr(0) = "0"
                                End If
                            End If
                        Else
                            strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, Xmlstr)
                            If strRetval_SetStr(0) <> "-1" Then
                                strRetval_SetStr(0) = "0"
                            End If
                        End If
                    Else

                        strRetval_SetStr = .FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, Xmlstr, ModBy, ModDt)

                    End If
                Else
                    If _ParentMnuId <> "" Then
                        strRetval_SetStr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If strRetval_SetStr(0) = "0" Then
                            strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, _ParentXML)
                            If strRetval_SetStr(0) = "-1" Then
                                strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, Xmlstr)
                                If strRetval_SetStr(0) <> "-1" Then
                                    strRetval_SetStr(0) = "0"
                                End If
                            Else
                                strRetval_SetStr(0) = "0"
                            End If
                        Else
                            strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, Xmlstr)
                            If strRetval_SetStr(0) <> "-1" Then
                                strRetval_SetStr(0) = "0"
                            End If
                        End If
                    Else
                        strRetval_SetStr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, KeyFieldValue, strUsrID, strLogDt, Xmlstr)
                        If strRetval_SetStr(0) <> "-1" Then
                            strRetval_SetStr(0) = "0"
                        End If
                    End If
                End If
                Return strRetval_SetStr

            End With
        Catch
            Throw
        End Try

    End Function


#End Region

End Class

End Namespace
