' Backs a bank-settings screen by turning the screen's XML into an entity collection and a
' DataSet, doing the work for the requested operation, and sending XML back. Each public method
' starts with objXMLMsg.FuncGetXMLString, which fills ColnEntVar and dsOM, and ends with
' FuncSetXMLString, which serializes them with any messages collected in strerrmsg. Results come
' back as a string array where element 0 is the status ("-1" on success) and element 1 is the XML.
' Fetch and save open a connection keyed by a user/menu/log-date string and close it in Finally,
' because the DAL calls find the connection by that key.
Imports System.Data.SqlClient
Imports System.Math
Imports WELNONOFRW.FRW
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Public Class OM_BankSetting
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' FnFetchFrmDB and FnSetToDB declare their own local objins, which hides this field inside
    ''' those methods.
    ''' </summary>
    Dim objins As New DAL_BankSetting
    Dim objBL As New BL_BankSetting
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objdalins As New DAL_BankSetting
    Dim dsBnkTbl As New DataSet
    Dim StrMsgParam As String
    Dim strCusID, strDDCNo, strKeyID, strScrMVal, ScrCaptnSchema As String
    Dim strconn As String
    Dim strerrmsg As String
    Dim dsOM As DataSet
    Dim strUsrID, strOPRTN, strMnuID, OprBrID As String
    Dim strLogDt As String
    Dim strUnqID As String
    ''' <summary>
    ''' Filled from the incoming XML on every call and read by FnRtnEntColValue, so it only ever
    ''' holds the most recent request.
    ''' </summary>
    Dim ColnEntVar As Collection()

    ''' <summary>
    ''' Passed as the schema to every FuncGetXMLString call, so it has to be set before any public
    ''' method runs.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get

        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get

        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    Dim StrFldNm As String
    ''' <summary>
    ''' Written only in FnFetchFrmDB's not-found branch; the array that method returns is LclRet,
    ''' not this one.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strDisplname As String

    ''' <summary>
    ''' Only copies the session business date (evBusnsDt) into the screen row and echoes the XML
    ''' back with status "-1". No database access happens here.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal allowoverride As String = "false") As String()
        Try
            Dim StrLocalRet(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            ' Assumes the parsed SAM_tBanksysInit table already has a first row; with no row this
            ' throws and the Catch rethrows it.
            dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("BussDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrLocalRet(0) = "-1"
            StrLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return StrLocalRet


        Catch

            Throw


        End Try

    End Function

    Dim strerrmsg1 As String
    Dim strTxnFlg As String = "N"
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim LclRet(2) As String
            Dim objins As New DAL_BankSetting
            Dim strFrmPrdCd, strFrmBnkDt As String
            Dim dsLstParam As New DataSet
            Dim ds As New DataSet 'create your dataset
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' With user "U1", menu "M5" and log value "L9", the key is "U1M5L9". The same key must
            ' reach both FuncCreateConnection and FuncCloseConnection.
            strUnqID = strUsrID & strMnuID & strLogDt
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strFrmPrdCd = CStr(dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("BnkName"))
            strFrmBnkDt = CStr(dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("BussDt"))

            ' BnkName from the screen is passed as the first lookup value, and BussDt as the
            ' second.
            LclRet = objins.FnFetchRec(strUnqID, strFrmPrdCd, strFrmBnkDt)

            ' Only tag "M" rebuilds the reply. For any other tag LclRet goes back exactly as
            ' FnFetchRec returned it, including its own XML.
            Select Case strOPRTN
                Case "M"
                    If LclRet(0) = "-1" Then
                        ' On success LclRet(1) is an XML record whose first "Table" row supplies
                        ' the seven columns copied into the screen row.
                        dsBnkTbl = objTTDepr.FnXMLToDS(LclRet(1), "")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("PrdDescr") = dsBnkTbl.Tables("Table").Rows(0).Item("PrdDescr")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("VerNo") = dsBnkTbl.Tables("Table").Rows(0).Item("VerNo")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("RevisionNo") = dsBnkTbl.Tables("Table").Rows(0).Item("RevisionNo")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("BnkCurr") = dsBnkTbl.Tables("Table").Rows(0).Item("BnkCurr")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("CmpName") = dsBnkTbl.Tables("Table").Rows(0).Item("CmpName")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("CurrRndFormat") = dsBnkTbl.Tables("Table").Rows(0).Item("CurrRndFormat")
                        dsOM.Tables("SAM_tBanksysInit").Rows(0).Item("IsDenmReq") = dsBnkTbl.Tables("Table").Rows(0).Item("IsDenmReq")
                    Else
                        ' A failed lookup adds validation message V017. LclRet(0) still holds the
                        ' fetch status, so the caller sees the failure through both the status and
                        ' the message.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTTDepr.FNReadResource("V017", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg

                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                    End If
                    ' Overwrites the fetched record XML with the screen XML, so the caller gets
                    ' its own screen back, either with the copied fields filled in or with V017
                    ' attached.
                    LclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            End Select
            Return LclRet

        Catch

            Throw
        Finally
            ' Runs even when an exception is thrown, releasing the connection opened under
            ' strUnqID.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles only tag "MC". For any other tag the Select falls through and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim LclRet(2) As String
            Dim objins As New DAL_BankSetting


            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strUnqID = strUsrID & strMnuID & strLogDt
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)

            Select Case strOPRTN
                Case "MC"
                    ' Wraps the screen XML in a MAINTAG root before it goes to
                    ' FnsUpdateBankSetting.
                    XMLStr = "<MAINTAG>" & XMLStr & "</MAINTAG>"
                    LclRet = objins.FnsUpdateBankSetting(XMLStr, strUnqID)
                    ' P006 is appended only when the update returns the "-1" success status.
                    ' LclRet(0) keeps the status the update set.
                    If LclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTTDepr.FNReadResource("P006", "en-US", "MSG"), "")
                    End If
                    LclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
                    Return LclRet

            End Select

        Catch

            Throw


        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the list DataSet for the given purpose as XML rather than as a status array.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        Try

            dsOM = New DataSet

            Dim ColList As New Collection
            Dim Values As New Collection

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            objDALBSy.FuncInitComp()
            ' Uses whatever strUnqID the last fetch or save call on this instance left behind.
            ' This method neither rebuilds the key nor opens a connection.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Nothing, Nothing)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch

            Throw

        End Try
    End Function
    ''' <summary>
    ''' Has no declared return type, so it returns Object; the value is the same two-element
    ''' status/XML array as the other methods. It reuses the dsOM field instead of creating a new
    ''' DataSet before parsing.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal allowoverride As String)
        Dim lstret(2) As String
        Dim StrRetMsg(2) As String
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
        lstret(0) = "-1"
        lstret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
        Return lstret

    End Function
    ''' <summary>
    ''' Makes no database call; it parses the XML and echoes it back with status "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As String) As String()
        Try
            Dim LclRet(2) As String
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            LclRet(0) = "-1"
            LclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return LclRet
        Catch

            Throw
        End Try
    End Function


End Class
