' Serves an audit-view screen by turning its request XML into a dataset plus a collection of
' environment values, acting on them, and rebuilding the XML as the reply. Each public call
' returns a string array whose element 0 is a status code and element 1 is the regenerated XML.
' FnFetchFrmDB reads the operation tag, primary key and user context, opens a connection keyed on
' screen, user and login date, and hands tag "V" to the business layer for audit validation.
' ColnEntVar, ds and strerrmsg are class fields shared by these calls, and the ScrXmlSchema value
' is passed to every parse.
Imports System.Data
Imports WELNONOFRW.FRW
Imports TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDB
Imports WELNONO.SAM.BL
Imports WELNONO.SAM.DAL
Imports WELNONOFRW.FRW.TTFileIO
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Namespace SAM.OM
Public Class OM_SAMAuditView
    Private objGarranixConfig As New CBS_Config.CBS_Config
    Private ObjBL As New clsBL_SAMAuditView
    Private objuna As New TTUnAuthorized.TTUnAuthorized
    Private objdrft As New TTDraft.DAL_Draft
    Private objDAL As New clsDAL_SAMAuditView
    Private ObjWELNONO As New clsWELNONO
    Private objTDll As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN
    Dim strscreenxml As String
    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objSys As New StrManip
    Dim Dsparam As New DataSet
    Dim dssupd As New DataSet
    Dim ds1 As New DataSet
    Dim objtll As New StrManip
    Dim objttdev As New StrManip
    Private objtxn As New DAComCon
    Private dsby As New DataSet
    Dim objxml As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' strerrmsg is the error buffer handed to each parse and rebuild call; in the "V" path it
    ''' takes the business layer's message.
    ''' </summary>
    Dim strMsgID, passval, mode, Returnval, strFetch, str, strerrmsg As String
    Private _ScrXmlSchema As String
    Dim XMLSchema, _ScrXmlCaption As String
    Dim strconn As String
    Dim StrRet(2) As String
    Dim strScreen As String
    Private StrLclRet(2) As String
    Dim StrLRet(2) As String
    Dim strCrtdBy As String
    Dim strMnuid As String
    Private objdraft As New TTDraft.DAL_Draft
    Dim strCrtdDt As String
    Dim strBusnsDt As String
    Dim struniqueid As String
    Dim strScrMnVal As String
    Dim strmode As String
    Dim tranmode1, tranmode2 As Boolean
    Dim strtxnflag As String
    Dim strScrChangXML As String
    Dim strPKID As String
    Dim strlang As String
    Dim strBrId As String
    Dim strBrName As String
    Dim DsSel As New DataSet
    Dim dssnew As New DataSet
    Dim dss1 As New DataSet
    ''' <summary>
    ''' The environment-value collection is filled by FuncGetXMLString, read with FnRtnEntColValue,
    ''' edited with FnChngEntColValues, then serialized back with the dataset.
    ''' </summary>
    Dim ColnEntVar() As Collection

    Dim ds, dsreturn, dsret, dsdraft, dss, dsnew As DataSet

    ''' <summary>
    ''' Parses the XML into a fresh dataset named DETAIL and serializes it straight back with status
    ''' "-1", without any database access.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()

        Try

            Dim strArr(2) As String
            Dim dsInit As New DataSet

            dsInit.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInit, strerrmsg, _ScrXmlSchema)

            strArr(0) = "-1"
            strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInit, strerrmsg)

            Return strArr

        Catch
            Throw
        End Try
    End Function
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

    End Function

    Public Function FnFetchFrmDB(ByVal strXml As String) As String()

        Try

            Dim clmPKs As New Collection
            Dim strTxnTag As String
            Dim dtxntbl As New DataTable


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            ' The operation tag picks the branch below. Only "V" is handled, so any other tag
            ' leaves the Select and the function returns Nothing.
            strTxnTag = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' The primary key comes from the first row of TBLCONTROLDEF, so a missing table or an
            ' empty table throws here.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Plain string concatenation: screen "S1", user "U1" and login date "D" give "S1U1D".
            ' The same key names the connection and is passed to FnChkValidAuditBL.
            struniqueid = strScreen + strCrtdBy + strCrtdDt
            strconn = objGarranixConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            Select Case strTxnTag

                Case "V"

                    ' The business object receives this screen's schema and caption before it
                    ' validates the rebuilt XML.
                    ObjBL.ScrXmlSchema = _ScrXmlSchema
                    ObjBL.ScrXmlCaption = _ScrXmlCaption

                    StrLclRet = ObjBL.FnChkValidAuditBL(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                    ' On status "0", element 1 holds a message. It is moved into strerrmsg before
                    ' the rebuild, so it is passed to FuncSetXMLString in place of the message
                    ' text.
                    If StrLclRet(0) = "0" Then

                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

            End Select


        Catch
            Throw
        End Try


    End Function
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()

    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function

    ''' <summary>
    ''' The IsParent flag on the first row of the first table chooses the evTASKNAME value. The
    ''' reply always carries status "-1" and is returned as Object, since no return type is
    ''' declared.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    ''' <summary>
    ''' Adds a string column and sets it on row 0 of the first table. DataColumnCollection.Add
    ''' throws if the column name already exists, and the assignment throws if that table has no
    ''' rows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, _
                              ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ScrXmlCaption As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(value As String)
            _ScrXmlCaption = value
        End Set
    End Property
   
    ''' <summary>
    ''' This value is passed to every FuncGetXMLString call and is copied to the business object, so
    ''' it is set before any call.
    ''' </summary>
    Public Property ScrXmlSchema As String
        Get

            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value

        End Set

    End Property

End Class
End Namespace
