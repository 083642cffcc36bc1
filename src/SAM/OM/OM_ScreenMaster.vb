' Maintains screen-master records by turning each XML request into a DataSet plus an
' entity-variable collection, branching on the operation tag, and calling validation, data-access,
' draft and pending-authorization components before serializing the DataSet and accumulated
' messages back to XML. Public methods return string arrays: element 0 is a status code, where
' "-1" marks success on most paths, and element 1 is the reply XML. The parsed request, the
' messages and the connection key live in instance fields that each call overwrites, so calls on
' one instance must not overlap. Database work runs on a connection keyed by struniqueid, which
' Finally blocks close.
Option Strict OFF

Imports Microsoft.VisualBasic
Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports TTData = TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.SAM.DAL
Imports WELNONO.SAM.BL
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper

Namespace SAM.OM

    Partial Public Class OM_ScreenMaster
        ''' <summary>
        ''' Supplies the connection string through GetCnStr each time a method opens a connection.
        ''' </summary>
        Private objBbkConfig As New CBS_Config
        ''' <summary>
        ''' Business-rule component for key validation, screen checks and view validation; its
        ''' ScrXmlSchema and ScrXmlCaption are copied from this class before those calls so it reads
        ''' the same message layout.
        ''' </summary>
        Private objBL As New clsBL_ScreenMaster
        ''' <summary>
        ''' Data-access component for the screen master table; FnSetToDB and FnDeleteFrmDB copy the
        ''' schema into it before inserting, updating or deleting.
        ''' </summary>
        Private objdal As New clsDAL_ScreenMaster
        Private ObjWELNONO As New clsWELNONO
        ''' <summary>
        ''' Used for XML and DataSet conversion (FnXMLToDS, FnDSToXML) and for reading localized
        ''' message text with FNReadResource.
        ''' </summary>
        Dim objTDll As New StrManip
        Private objWELNONOGEN As New clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        Dim objSys As New StrManip
        Dim passval As String
        ''' <summary>
        ''' Entity variables filled by FuncGetXMLString, read by name (evBrId, evUsrId, evOprtnTag
        ''' and so on) through FnRtnEntColValue, changed through FnChngEntColValues, and written
        ''' back into the reply by FuncSetXMLString.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' ds holds the parsed screen record for the current request; dsreturn holds the outer
        ''' result of a pending-record lookup in FnFetchFrmDB.
        ''' </summary>
        Dim ds, dsreturn As DataSet
        ''' <summary>
        ''' strerrmsg collects message entries through FuncAppendMessage, or takes a message
        ''' returned by a component, and FuncSetXMLString embeds it in the reply.
        ''' </summary>
        Dim strFetch, strerrmsg As String
        Private mode As String
        Dim Dsparam As New DataSet
        Dim Returnval As String
        ''' <summary>
        ''' Must be set through ScrXmlSchema before any request method runs, because every
        ''' FuncGetXMLString call and the business and data components read it.
        ''' </summary>
        Private _ScrXmlSchema As String
        Dim strconn As String
        ''' <summary>
        ''' Shared result array returned by FnCallFrmUIEvent; FnSetToDB also reassigns it to hold
        ''' draft-delete and pending-lookup results.
        ''' </summary>
        Dim StrRet(2) As String

        ''' <summary>
        ''' Prepares the reply for a freshly opened screen. It parses the request into a local
        ''' DataSet named DETAIL, copies the caller's branch id into BrId of TBLCONTROL row 0, and
        ''' returns "-1" with the re-serialized XML. The parsed message must contain TBLCONTROL with
        ''' at least one row, or the assignment throws.
        ''' </summary>
        Public Function FnInitPage(ByVal StrXml As String) As String()
            Try
                Dim Dsinit As New DataSet
                Dim strBrId As String
                Dim StrRetLcl(2) As String
                Dsinit.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, Dsinit, strerrmsg, _ScrXmlSchema)
                strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                Dsinit.Tables("TBLCONTROL").Rows(0).Item("BrId") = strBrId
                StrRetLcl(0) = "-1"
                StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Dsinit, strerrmsg)
                Return StrRetLcl
            Catch
                Throw
            End Try
        End Function
        '''''''''''''''''''VIEW   Function'''''''''''''''''''''''''''''
        Public Function FnViewrecord(ByVal UniqueId As String, ByVal ScrIUd As String) As Boolean

        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String) As String

        End Function
        ''' <summary>
        ''' Sets evTASKNAME to one of two task names according to the IsParent flag in the first row
        ''' of the first table, then returns "-1" with the reply XML. With no declared return type
        ''' the function returns Object, which here is the StrRet array.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' Under Option Strict Off the column value is compared with True through late binding,
            ' so a Boolean or any value convertible to one is accepted.
            If (ds.Tables(0).Rows(0).Item("IsParent") = True) Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        End Function
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        ''' <summary>
        ''' Adds a string column named ItmName to the first table and stores ItmVal in row 0, which
        ''' is how audit fields such as last-modified or approval values are attached before an
        ''' insert or update. The first table must have a row, and the name must not already exist
        ''' there, because DataColumnCollection.Add throws DuplicateNameException on a repeated
        ''' name. Callers ignore the return value.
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
        ''' Menu id from evMnuId, passed as the screen argument of the pending, approval and draft
        ''' calls.
        ''' </summary>
        Private strScreen As String
        Private StrLclRet(2) As String
        Private strCrtdBy As String
        Dim strCrtdDt As String
        ''' <summary>
        ''' Connection and transaction key for objtxn, built as menu id + user id + the request's
        ''' evDateTime value; for example, menu "M1", user "U2" and time value "T3" give "M1U2T3".
        ''' </summary>
        Private struniqueid As String
        ''' <summary>
        ''' ScrId of the record being worked on, which is the key for master and pending lookups.
        ''' </summary>
        Private strScrMnVal As String
        Private strmode As String
        Dim tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' Connection manager shared by FnFetchFrmDB and FnSetToDB, which open, commit, roll back
        ''' and close by struniqueid; FnDeleteFrmDB uses its own local instance instead.
        ''' </summary>
        Dim objtxn As New TTData.DAComCon
        Dim strtxnflag As String
        Private strScrChangXML As String
        Private strPKID As String
        ''' <summary>
        ''' Draft store used for save-as-draft (NF, GF), draft fetch (G) and draft removal after a
        ''' draft-based create (GC).
        ''' </summary>
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft()
        ''' <summary>
        ''' Pending-authorization store where records awaiting approval are inserted, updated,
        ''' fetched, approved, rejected and deleted, keyed by menu id, screen id and branch.
        ''' </summary>
        Dim objuna As New TTUnAuthorized

        ''' <summary>
        ''' Loads data for the screen according to evOprtnTag. M fetches an existing screen for
        ''' modification and prefers a pending copy over the master row; N checks a new screen id; G
        ''' restores a saved draft; U shows a pending record; H lists history; V shows a record
        ''' read-only. A connection is opened before branching, and the Finally block closes it on
        ''' every exit.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String) As String()
            Try
                colparam = New Collection
                Dim StrSts(2) As String
                Dim strDate As String
                Dim strmode As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strmode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                ' HDU_PK_ID identifies the draft or pending entry; G, U and H use it as their
                ' lookup key, and G writes it back after overwriting the row.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                Dim strBrId As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Uses the same key scheme as the other methods, so FuncCloseConnection in Finally
                ' finds the connection opened below.
                struniqueid = strScreen + strCrtdBy + strDate

                strconn = objBbkConfig.GetCnStr
                ' Opened for every mode, including those that only validate; no transaction is
                ' begun because this method only reads.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                objuna.FuncInitComp()

                ' ScrId in row 0 of the first table is the screen key used by the master and
                ' pending lookups.
                strScrMnVal = (ds.Tables(0).Rows(0).Item("ScrId"))

                If strmode = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' FnKeyvaldtn receives the request re-serialized from ds. Status "0" means the
                    ' key failed and its element 1 becomes the message; "-1" continues. Any other
                    ' status leaves the If without a Return, so the function returns Nothing.
                    StrLclRet = objBL.FnKeyvaldtn(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        Dim dsremark As New DataSet
                        ' A pending change for this screen is checked first. Status "6" reports
                        ' message P010, "0" falls back to the approved master row, and any other
                        ' status is read as XML of the pending copy.
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                        If StrLclRet(0) = "6" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ElseIf StrLclRet(0) <> "0" Then

                            ' The pending payload is wrapped twice: the first cell of the outer
                            ' XML holds another XML document whose first row carries the screen
                            ' fields.
                            dsreturn = objTDll.FnXMLToDS(StrLclRet(1), "")
                            dsremark = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")
                            ' Only these eight columns and the branch id are copied, so other
                            ' fields in ds keep the values the client sent.
                            ds.Tables(0).Rows(0).Item("ScrId") = dsremark.Tables(0).Rows(0).Item("ScrId")
                            ds.Tables(0).Rows(0).Item("ScrName") = dsremark.Tables(0).Rows(0).Item("ScrName")
                            ds.Tables(0).Rows(0).Item("TblName") = dsremark.Tables(0).Rows(0).Item("TblName")
                            ds.Tables(0).Rows(0).Item("SchTxt") = dsremark.Tables(0).Rows(0).Item("SchTxt")
                            ds.Tables(0).Rows(0).Item("KeyFlds") = dsremark.Tables(0).Rows(0).Item("KeyFlds")
                            ds.Tables(0).Rows(0).Item("ApprvLvl") = dsremark.Tables(0).Rows(0).Item("ApprvLvl")
                            ds.Tables(0).Rows(0).Item("BaseTbl") = dsremark.Tables(0).Rows(0).Item("BaseTbl")
                            ds.Tables(0).Rows(0).Item("PrdID") = dsremark.Tables(0).Rows(0).Item("PrdID")
                            ds.Tables("TBLCONTROL").Rows(0).Item("BrId") = strBrId
                            ' Called after the fields are copied and before serialization, so any
                            ' entity values it sets on ColnEntVar reach the reply.
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strBrId, "N", "N")
                            ' When the status lookup returns "-1", SendToEdit, LstModBy and
                            ' LstModDt become the modified-status, modified-by and modified-date
                            ' entity variables.
                            StrSts = objdal.FuncGetScreenStatus(struniqueid, strScrMnVal)
                            If StrSts(0) = "-1" Then
                                Dim dsstatus As New DataSet
                                dsstatus = objTDll.FnXMLToDS(StrSts(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstatus.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstatus.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstatus.Tables(0).Rows(0).Item("LstModDt"))
                                dsstatus = Nothing
                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            ' Only the table count is tested here, so the first table must still
                            ' have a row or Rows(0) throws.
                            DsSel = objTDll.FnXMLToDS(objdal.FuncSAM_sSelScrMstDet(struniqueid, strScrMnVal), "")
                            If DsSel.Tables.Count > 0 Then
                                ds.Tables(0).Rows(0).Item("ScrId") = DsSel.Tables(0).Rows(0).Item("ScrId")
                                ds.Tables(0).Rows(0).Item("ScrName") = DsSel.Tables(0).Rows(0).Item("ScrName")
                                ds.Tables(0).Rows(0).Item("TblName") = DsSel.Tables(0).Rows(0).Item("TblName")
                                ds.Tables(0).Rows(0).Item("SchTxt") = DsSel.Tables(0).Rows(0).Item("SchTxt")
                                ds.Tables(0).Rows(0).Item("KeyFlds") = DsSel.Tables(0).Rows(0).Item("KeyFlds")
                                ds.Tables(0).Rows(0).Item("ApprvLvl") = DsSel.Tables(0).Rows(0).Item("ApprvLvl")
                                ds.Tables(0).Rows(0).Item("BaseTbl") = DsSel.Tables(0).Rows(0).Item("BaseTbl")
                                ds.Tables(0).Rows(0).Item("PrdID") = DsSel.Tables(0).Rows(0).Item("PrdID")
                                ds.Tables("TBLCONTROL").Rows(0).Item("BrId") = strBrId
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strBrId, "N", "N")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                StrLclRet(0) = "0"
                                ' V017 is returned with status "0" when the master lookup yields
                                ' no table.
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        End If
                        Return StrLclRet
                    End If
                ElseIf strmode = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' For a new screen FnChkScreen decides. Both outcomes return at once with its
                    ' element 1 as the message and differ only in status "0" or "-1".
                    StrLclRet = objBL.FnChkScreen(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                ElseIf strmode = "G" Then
                    ' StrLclRet(0) keeps FnGetDraft's status and is returned as it is.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ' If the draft holds no rows, the branch ends without a Return and the
                    ' function returns Nothing.
                    If (dsdraft.Tables(0).Rows.Count > 0) Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        ' Copies by column position, so the draft's first table needs at least as
                        ' many columns as the first table of ds, in the same order; for a
                        ' five-column ds, positions 0 to 4 are copied.
                        For rownum As Integer = 0 To ds.Tables(0).Columns.Count - 1
                            ds.Tables(0).Rows(0).Item(rownum) = dsdraft.Tables(0).Rows(0).Item(rownum)
                        Next
                        ' Restored after the copy because the positional overwrite may have
                        ' replaced the key.
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                ElseIf strmode = "U" Then
                    ' Unlike the other branches, the reply is built from dsnew, the unwrapped
                    ' pending copy, instead of the request ds.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strBrId, "N", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg)
                    Return StrLclRet
                ElseIf strmode = "W" Then
                ElseIf strmode = "H" Then
                    Dim dtHIST As New DataTable
                    Dim dsHist As New DataSet
                    Dim colparam As New Collection
                    colparam.Add(strPKID)
                    ' Loads history rows keyed by strPKID; an empty ScrHist column and a copy of
                    ' TBLCONTROLDEF are added so the reply also carries the transaction info.
                    dsHist = objdal.FuncSAM_sSelScreen_H(struniqueid, strPKID)
                    FnAssignToDS(dsHist, "ScrHist", "")
                    ' A copy is required because a DataTable can belong to only one DataSet, and
                    ' Tables.Add throws ArgumentException for a table that ds already owns.
                    dtHIST = ds.Tables("TBLCONTROLDEF").Copy 'Trn Info-xml
                    dsHist.Tables.Add(dtHIST)
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strBrId, "N", "N")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHist, strerrmsg)
                    StrLclRet(0) = "-1"
                    ' Closes the connection before returning; the Finally block then calls
                    ' FuncCloseConnection again with the same key.
                    objtxn.FuncCloseConnection(struniqueid)
                    Return StrLclRet
                ElseIf strmode = "V" Then
                    Dim StrValid(3) As String
                    Dim dttranxml As New DataTable("TBLCONTROLDEF")
                    ' Table lookup by name ignores case when only one table matches, so
                    ' "tblcontroldef" finds TBLCONTROLDEF; the copy replaces the empty table
                    ' created on the line above.
                    dttranxml = ds.Tables("tblcontroldef").Copy
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' Validation runs on the original request text, not on ds.
                    StrValid = objBL.FnViewRecordValidation(struniqueid, strXml)
                    ' With Option Strict Off the string status is converted to a number for this
                    ' comparison, so "0" equals 0, while a non-numeric status throws
                    ' InvalidCastException.
                    If StrValid(0) = 0 Then
                        StrLclRet(0) = "0"
                        strerrmsg = StrValid(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        DsSel = objTDll.FnXMLToDS(objdal.FuncSAM_sSelScrMstDetView(struniqueid, strScrMnVal), "")
                        If DsSel.Tables.Count > 0 Then
                            ' The view result is copied, renamed DETAIL, has its first table
                            ' renamed SAM_tScrMst, and is given the control-table copy so the
                            ' reply keeps the transaction info.
                            dss = DsSel.Copy()
                            dss.DataSetName = "DETAIL"
                            dss.Tables(0).TableName = "SAM_tScrMst"
                            dss.Tables.Add(dttranxml)
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, strBrId, "N", "N")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            StrLclRet(0) = "-1"
                            Return StrLclRet
                        Else
                            ' Returns status "0" with V017 when the view lookup returns no table.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "Validations", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "0"
                        End If
                    End If
                    Return StrLclRet
                End If
            Catch
                Throw
            Finally
                ' Runs on every exit, including early Returns, branches that end without a Return,
                ' and rethrown exceptions.
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function

        Private strMsgID As String
        ''' <summary>
        ''' Working copies for FnSetToDB: dsby holds ds plus the added audit columns, and dssupd and
        ''' ds1 hold the outer and inner XML returned by an approval.
        ''' </summary>
        Private dsby, ds1, dssupd As New DataSet
        Private strscreenxml As String
        ''' <summary>
        ''' The caller sets the parent values before FnSetToDB when this screen is created from a
        ''' parent screen; a non-empty parent menu id makes a create also register a pending entry
        ''' for the parent, with ParentXML as its payload.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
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
        ''' Writes changes according to evOprtnTag: NC and GC create a screen, MC modifies one, NF
        ''' and GF save a draft, R rejects a pending change and A approves one. Each branch opens a
        ''' connection keyed by struniqueid, performs its writes inside a ReadCommitted transaction,
        ''' and commits only when the final status is "-1", otherwise rolling back; Finally closes
        ''' the connection. allowoverride is passed unchanged to the master insert and update calls.
        ''' Any other tag returns Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                Dim strBrId As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                Dim struniqeComnid As String
                struniqeComnid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strScreen + strCrtdBy + struniqeComnid
                strScrMnVal = (ds.Tables(0).Rows(0).Item("ScrId"))
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                passval = objTDll.FnDSToXML(ds)
                ' HDU_PK_ID identifies the draft that GC deletes after creating the screen.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                objdal.ScrXmlSchema = _ScrXmlSchema
                ' Validation runs before the transaction begins. A failed key or screen check
                ' returns "0" with the component's message, and Finally closes the connection.
                If mode = "NC" Or mode = "GC" Then
                    Dim strRecChkr, strNewHstChkr, WithApprval As String
                    strconn = objBbkConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    strtxnflag = "Y"
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objBL.FnKeyvaldtn(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objBL.FnChkScreen(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                        If StrLclRet(0) = "0" Then
                            strerrmsg = StrLclRet(1)
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        Else
                            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTData.DAComCon.UdtTransactionLevel.ReadCommitted)
                            ' Status "0" from FnChkApprv takes the direct path, inserting the
                            ' record with LstApprvdDt set to the login date and LstApprvdBy set to
                            ' AUTO. Any other status inserts it with WithApprval "N" and then
                            ' records a pending entry for approval.
                            StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                            If StrLclRet(0) = "0" Then
                                dsby = ds.Copy()
                                FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                                FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                                ' FnIsHistory receives strScreen for both screen arguments, and
                                ' its result is passed as the history flag of the insert.
                                strNewHstChkr = FnIsHistory(struniqueid, strScreen, strScreen)
                                StrLclRet = objdal.FuncSAM_sInsScrMst(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), strNewHstChkr, allowoverride)
                                strerrmsg = StrLclRet(1)
                            Else
                                WithApprval = "N"
                                StrLclRet = objdal.FuncSAM_sInsScrMst(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), WithApprval, allowoverride)
                                strerrmsg = StrLclRet(1)
                                ' Captured after the insert so the pending entry stores the
                                ' submitted record as XML.
                                strScrChangXML = objTDll.FnDSToXML(ds)

                                ' A failed insert skips the pending entries, and its non "-1"
                                ' status causes the rollback below.
                                If StrLclRet(0) <> "-1" Then
                                ElseIf _ParentMnuId <> "" Then
                                    ' With a parent menu set, the parent's pending entry is
                                    ' created first, and only when none exists (status "0"); this
                                    ' screen's entry follows. If the parent insert fails, this
                                    ' screen's entry is not created.
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrId)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                            If StrLclRet(0) <> "-1" Then
                                                strRecChkr = "0"
                                            End If
                                        Else
                                            strRecChkr = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                        If StrLclRet(0) <> "-1" Then
                                            strRecChkr = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                    If StrLclRet(0) <> "-1" Then
                                        strRecChkr = "0"
                                    End If
                                End If

                            End If
                        End If
                    End If
                    ' FnDeleteDraft is called whether or not the insert succeeded; its result goes
                    ' to StrRet, so it does not affect the commit decision.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    ' From here the caller always gets status "-1", and whether the create
                    ' succeeded shows only in the messages carried by strerrmsg.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                ElseIf mode = "MC" Then
                    Dim strAppNdRej, strNewHstChkr, strUnAuthApprv, strUnAuthRej As String
                    Dim APPNDREP, HSTCNT As String

                    strconn = objBbkConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    ' Unlike create, the transaction starts before any check.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTData.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)
                    ' Status "0" from FnChkApprv updates the master directly with flags "Y" and
                    ' "N", using a copy of ds that carries the added LSTMODDT and LSTMODBY
                    ' columns.
                    If StrLclRet(0) = "0" Then
                        strUnAuthApprv = "Y"
                        strUnAuthRej = "N"
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncSAM_sUpdScrMst(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strUnAuthApprv, strUnAuthRej)
                    Else
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' Otherwise the master is updated from the raw request, and then a pending
                        ' entry is inserted when none exists ("0") or updated when one does; the
                        ' pending call runs only after a successful master update.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                        If StrRet(0) = "0" Then
                            APPNDREP = "Y"
                            HSTCNT = "N"
                            dsby = ds.Copy()
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            StrLclRet = objdal.FuncSAM_sUpdScrMst(struniqueid, strXml, allowoverride, APPNDREP, HSTCNT)
                            If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strCrtdBy, strCrtdDt, strscreenxml)
                        Else
                            strAppNdRej = "Y"
                            strNewHstChkr = "N"
                            StrLclRet = objdal.FuncSAM_sUpdScrMst(struniqueid, strXml, allowoverride, strAppNdRej, strNewHstChkr)
                            If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strScreen, strScrMnVal, strBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                        End If
                    End If

                    ' Here StrLclRet comes from the pending-entry call (or the master update when it
                    ' failed, or the direct update), and
                    ' that result alone decides commit or rollback below.
                    If StrLclRet(0) = "-1" Then
                        ' Success appends P001. Failure appends E001 and keeps the failing call's
                        ' status, which triggers the rollback below.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "NF" Or mode = "GF" Then

                    strconn = objBbkConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTData.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' The whole record is stored as draft XML, and no validation runs for drafts.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, strBrId, "", strscreenxml, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "R" Then
                    strconn = objBbkConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTData.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' FnReject's status is replaced by the master update that follows, so only
                    ' FuncSAM_sUpdScrMst decides commit or rollback.
                    StrLclRet = objuna.FnReject(struniqueid, strScreen, strScrMnVal, strBrId)
                    Dim strAppNdRej, strNewHstChkr As String

                    ' Flag "R" is passed in the position where create and modify pass the append
                    ' flag.
                    strAppNdRej = "R"
                    strNewHstChkr = "N"

                    StrLclRet = objdal.FuncSAM_sUpdScrMst(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strAppNdRej, strNewHstChkr)

                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        ' After a successful reject the returned status is "0", not "-1"; a
                        ' failure returns the data layer's status.
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "A" Then
                    strconn = objBbkConfig.GetCnStr
                    tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTData.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' FnApprove's status picks the outcome. "1" carries the record to approve; "2"
                    ' reports P003 and commits; "3", "4" and "5" report P007, Prc008 and P008 and
                    ' roll back.
                    StrLclRet = objuna.FnApprove(struniqueid, strScreen, strScrMnVal, strBrId, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "1" Then
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ' Column 0 of the outer result holds the record XML, which becomes ds; the
                        ' loop then adds each other column of that outer row to ds, so outer
                        ' columns X, A and B add A and B.
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                        ds = ds1.Copy()
                        For rownum As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(rownum).ToString(), dssupd.Tables(0).Rows(0).Item(rownum))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim strAppNdRej, strNewHstChkr As String

                        strAppNdRej = "N"
                        strNewHstChkr = "Y"
                        ' Approval updates the master with flags "N" and "Y" and removes the
                        ' pending entry only if that update succeeded, giving P003 on success and
                        ' Err014 otherwise.
                        StrLclRet = objdal.FuncSAM_sUpdScrMst(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride, strAppNdRej, strNewHstChkr)
                        If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strScreen, strScrMnVal, strBrId)
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "Err014"
                        End If
                    ElseIf StrLclRet(0) = "2" Then
                        strMsgID = "P003"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "Prc008"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If
                    ' For a status outside "1" to "5", strMsgID is not set in this call, so it
                    ' keeps the value from an earlier approval on this instance.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    ' The reply is built from ds, which for status "1" is the approved record
                    ' rather than the request.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function
        '''''''''''''''To display the information during delete''''

        Private _ScrXmlCaption As String

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property
        ''' <summary>
        ''' Receives the master lookups in the M and V branches of FnFetchFrmDB.
        ''' </summary>
        Dim DsSel As New DataSet
        ''' <summary>
        ''' Deletes a screen. It reads the key from the KeyField1 column of SAM_tScrMst row 0, opens
        ''' its own connection and ReadCommitted transaction keyed by menu id + user id +
        ''' evDateTime, removes pending entries for that key, and then deletes the master row.
        ''' ColnEntVar, objtxn, objuna and struniqueid are locals here, while ds and strerrmsg are
        ''' the shared fields.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String) As String()

            Dim ColnEntVar() As Collection
            Dim strMnuId, strUsrId, strLogDt, strBrId, strUniDate, strOprMode As String
            Dim objtxn As New TTData.DAComCon
            Dim strconn, strpkval, struniqueid As String
            Dim objWELNONOLcl As New clsWELNONO
            Dim dsret As New DataSet
            Dim objuna As New TTUnAuthorized
            Dim Strscrid As String
            Try
                Dim StrRetLcl(2) As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strOprMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strconn = objBbkConfig.GetCnStr
                strMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strUniDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                Strscrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                struniqueid = strMnuId + strUsrId + strUniDate
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strpkval = ds.Tables("SAM_tScrMst").Rows(0).Item(KeyField1)
                objtxn.FuncCreateConnection(struniqueid, strconn)
                objtxn.FuncBeginTransaction(struniqueid, TTData.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Reads the public property, which returns the same value as _ScrXmlSchema.
                objdal.ScrXmlSchema = ScrXmlSchema
                ' Pending entries are removed first; if that fails, its element 1 becomes the
                ' message and status "0" is returned without touching the master row.
                StrRetLcl = objuna.FnDelUnAuthRecs(struniqueid, strMnuId, strpkval, strBrId)
                If StrRetLcl(0) = "-1" Then
                    ' On failure StrRetLcl(0) keeps FnDelete's status and E001 is appended.
                    StrRetLcl = objdal.FnDelete(struniqueid, strpkval)
                    If StrRetLcl(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                    StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    StrRetLcl(0) = "0"
                    strerrmsg = StrRetLcl(1)
                    StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' Only a delete of the master row commits; a failed step rolls back.
                If StrRetLcl(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return StrRetLcl
            Catch ex As Exception
                ' Rolls back before rethrowing so that a partly applied delete is undone; Finally
                ' still closes the connection.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function


        ''' <summary>
        ''' dsdraft, dss and dsnew hold the unwrapped draft, view and pending results in
        ''' FnFetchFrmDB between parsing and serialization.
        ''' </summary>
        Dim dsdraft, dss, dssnew As New DataSet
        Dim colparam As Collection

        ''' <summary>
        ''' Column of SAM_tScrMst that FnDeleteFrmDB reads as the key to delete.
        ''' </summary>
        Private ReadOnly KeyField1 As String = "ScrId"
        Dim dsnew As New DataSet
        Dim dt As New DataTable
        ''' <summary>
        ''' Browser language from evUsrBrwLang, passed to FNReadResource so that message text is
        ''' localized.
        ''' </summary>
        Dim strlang As String
    End Class
End Namespace
