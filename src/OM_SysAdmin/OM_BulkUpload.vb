' Turns XML event messages from a screen into datasets and back, and looks up list items and
' sequence numbers for it. FnAssgnEvToStr copies the event header (screen, user, language,
' operation, menu, business date, time, branch) into class fields and builds strUnqID from user,
' screen and time. FnRtnListItem must run that step first, because it passes strUnqID to objsys.
' FnInitPage parses the screen XML against _ScrXmlSchema and serialises it again. The auto-number
' helpers fetch the next value from objSeqGen, and FnSetAutoNum also commits it.
Imports Microsoft.VisualBasic
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data.SqlClient
Imports System.Convert
Imports System.Web
Imports System.Data
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_SysAdmin
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTAuditTrail
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.BL_SysAdmin


Namespace OM_SysAdmin
Public Class OM_BulkUpload
    Dim StrRet(2), StrLclRet(2) As String
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, StringXml, strScrMVal As String
    Dim strTblName, strConn, strUnqID, strPkid, StrMsgId, strDtTime As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Shared by FnInitPage and FnRtnListItem as the collection array that FuncGetXMLString fills
    ''' and FuncSetXMLString reads.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element and is passed to every XML parse and serialise call in the
    ''' class.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Each name gets its own new DataSet. The class-level ds is the one FnRtnListItem fills.
    ''' </summary>
    Dim dsobj, ds, dssel, dsun As New DataSet
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim str(2) As String
    Dim StrEffDt As String
    Dim StrMinsalary As String
    Dim StrNo_Times As String
    Dim StrTax_Per As String
    Dim strOptionType As String
    Dim StrCusId As String
    Dim strLang, strbusnsdt As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim StrOprBrId As String
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet
    Dim StrCommitFld As String
    Dim dsRtn, dsDes As New DataSet
    Dim StrEdit As String
    Dim StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String
    Dim objBSyGen As New clsWELNONOGEN
    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_DataUpload
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_DataUpload
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO


    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()


    End Function
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
       

    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
     
    End Function
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

      
    End Function
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' These locals hide the class fields of the same names, so page initialisation leaves
            ' the shared datasets alone.
            Dim ds, dsobj, dscount As New DataSet
            Dim str(2) As String

            ds.DataSetName = "DETAIL"
            ' The first parse uses the screen schema and fills ColnEntVar and ds. The second
            ' parse, without a schema, fills dsobj from the same XML.
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsobj, ds, StrErrMsg)
            ' Slot 0 carries the code "-1" and slot 1 the regenerated XML. Slot 2 stays Nothing.
            str(0) = "-1"
            str(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return str
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value without committing it. If the first table has no rows, the
    ''' function ends without a Return and yields Nothing. If no table comes back, indexing
    ''' Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsObj As New DataSet
        Dim dt As New DataSet
        Dim strValue As String
        Try
            With objSeqGen
                ' GetNextValue answers with XML, which is converted to a dataset so its Value
                ' column can be read.
                dsObj = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsObj.Tables(0).Rows.Count > 0 Then
                    strValue = dsObj.Tables(0).Rows(0).Item("Value")
                    Return strValue
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Only the first row of the first parsed table is read. A missing ev* column throws, and the
    ''' exception is passed on unchanged.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsObj As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsObj, DS, StrErrMsg)
            strScrID = dsObj.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsObj.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsObj.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsObj.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsObj.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsObj.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsObj.Tables(0).Rows(0).Item("evDateTime")
            ' For example, user "U1", screen "SCR 01" and time "12 30" give "U1SCR 0112 30", and
            ' removing the spaces leaves "U1SCR011230".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsObj.Tables(0).Rows(0).Item("evBrId")
            ' The connection string is refreshed from configuration on every event parse.
            strConn = objBConfg.GetCnStr

        Catch EX As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column on SAM_tBrMst and writes ItmVal into each row. Adding a
    ''' column name that already exists throws a DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For i1 As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(i1)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fetches the next value and then commits it with SetNextValue. If either dataset has no table
    ''' or no row, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsObj As New DataSet
        Dim dt As New DataSet
        Dim strValue As String
        Try
            With objSeqGen
                dsObj = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsObj.Tables.Count > 0 Then
                    If dsObj.Tables(0).Rows.Count > 0 Then
                        strValue = dsObj.Tables(0).Rows(0).Item("Value")
                        dt = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")
                        ' If the commit reports Changed other than "0", its own Value wins. For
                        ' example, a fetched "105" with Changed "1" and Value "106" returns "106",
                        ' while Changed "0" returns "105".
                        If dt.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strValue = dt.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strValue
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim StrFldNm As Collection
        Dim Coln As New Collection
        StrFldNm = New Collection
        Dim strRtnXML As String
        Dim dsFldNm As New DataSet
        Try
            ' Must run before the lookup below, because it sets strUnqID, which
            ' objsys.FnRtnListItem needs.
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' Both cases are empty, so every purpose goes to the same lookup.
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select
            ' Initialises objsys before its list lookup runs.
            objsys.FuncInitComp()
            ' StrFldNm and Coln are passed in as new, empty collections.
            dsFldNm = objsys.FnRtnListItem(strUnqID, strPurpose, StrFldNm, Coln)
            strRtnXML = objTheDll.FnDSToXML(dsFldNm)
            Return strRtnXML
        Catch Ex As Exception
            Throw
        Finally
            dsFldNm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' ParentScrId, ParentMnuId and ParentXML only store values. No method in this class reads
    ''' them.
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

    ''' <summary>
    ''' Passed as the schema to FuncGetXMLString in FnInitPage and FnRtnListItem, so it should be
    ''' set before either is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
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
End Class
End Namespace
