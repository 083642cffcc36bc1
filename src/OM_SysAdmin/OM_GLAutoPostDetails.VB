Imports System.Collections.Generic
Imports System.Diagnostics
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports TTDataAccess.FRW
Imports DAL_SysAdmin
Imports BL_SysAdmin

Namespace OM_SysAdmin
Public Class OM_GLAutoPostDetails

    '****************************************************SCREEN Related Variable HAS TO BE CHECKED ONCE*****************************************************

    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim ColnEntVar() As Collection
    Dim strErrMsg As String
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim StrBrId As String
    Dim strScreenXml As String
    Dim strUniqId As String
    Dim strMenuId As String
    Dim strScrID As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strLoginTime As String
    Dim strMainval As String
    Dim StrLclRet(2) As String
    Dim strlang As String
    Dim strconn As String
    Dim strMode As String
    Dim strPKID As String
    Dim strMsgID As String
    Dim strScrFldId As String
    Dim strOptrnId As String
    Dim strunauth(2) As String
    Private ds As New DataSet
    Dim STRBR() As String
    Dim ObjBL As New BL_GLAutoPostDetails
    Dim ObjDAl As New DAL_GLAutoPostDetails
    Dim strmsgparam1 As String
    Dim dsobj As New DataSet
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation    'Object creation
    Dim DSBR As New DataSet
    Dim strScreenXml1 As String
    '***************************************************
    '****************************************************************************************************************
    '**************************************************PROCEDURE FOR MESSAGE ASSIGNMENT********************************

    Private Function FnAssgnEnvVar(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMenuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strLoginTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strUniqId = strMenuId + strCrtdBy + strLoginTime
            strMainval = ds.Tables(0).Rows(0).Item("Option")

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '****************************************************************************************************************
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    '*************************************************************************************************************************************************************
    '*****************************TO DATABASE*******************************************************************************
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Try
            FnAssgnEnvVar(strXml, ColnEntVar, ds)
            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            objtxn.FuncBeginTransaction(strUniqId, UdtTransactionLevel.ReadCommitted)
            strScreenXml = objTDll.FnDSToXML(ds)
            Select Case strMode
                Case "NC", "GC"
                    DSBR = objTDll.FnXMLToDS(strScreenXml, "")
                    strScreenXml1 = objTDll.FnDSToXML(DSBR)
                    strScreenXml1 = Replace(strScreenXml1, "&lt;", "<")
                    strScreenXml1 = Replace(strScreenXml1, "&gt;", ">")
                    STRBR = objbr.FnBrValidation(strMenuId, strScreenXml1, strMode, strUniqId, strlang, False, "", "", "", "", "")
                    If STRBR(0) = "0" Then
                        strmsgparam1 = "To Save, Click on Draft"
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V561", "Validation", objTDll.FNReadResource("V561", strlang, "MSG"), "")
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V561", "Validation", strmsgparam1, "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                    StrLclRet = ObjDAl.FnInsert(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt, strScreenXml, strScrID, strMode)
                    If StrLclRet(0) = "-1" Then
                        strunauth = objuna.FnInsertUnAuth(strUniqId, strMenuId, strMainval, StrBrId, "", strCrtdBy, strCrtdDt, strScreenXml)
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Case "MC"
                    StrLclRet = ObjDAl.FnUpdate(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt, strScreenXml, StrBrId, strMode, strScrID)
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "PROCESS", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    End If
                Case "A"
                    StrLclRet = ObjDAl.FnApprove(strUniqId, strMenuId, strMainval, StrBrId, strCrtdBy, strCrtdDt, strMode)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                    End If
                Case "R"
                    StrLclRet = ObjDAl.FnReject(strUniqId, strMenuId, strMainval, StrBrId, strMode, strScreenXml, strCrtdBy, strCrtdDt)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                    End If
                Case "NF", "GF"
                    StrLclRet = ObjDAl.FnDraftConf(strUniqId, strMenuId, strMainval, StrBrId, strScreenXml, strCrtdBy, strCrtdDt, strPKID)
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
            End Select

            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUniqId)
            Else
                objtxn.FuncRollbackTransaction(strUniqId)
            End If
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncRollbackTransaction(strUniqId)
            Throw ex
        End Try
    End Function
    '************************************************************************************************************************************
    '******************************FROM DATABASE*****************************************************************
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean) As String()
        Try

            FnAssgnEnvVar(strXml, ColnEntVar, ds)
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            ObjBL.ScrXmlCaption = ScrXmlCaption
            ObjBL.ScrXmlSchema = ScrXmlSchema
            Select Case strMode

                Case "N"
                    Dim strTask As String
                    strTask = "GeneralClearing"
                    If ds.Tables("TBLCONTROL").Rows(0).Item("Option") = "Outward" Then
                        StrLclRet = ObjDAl.FnPRD_OWGRDINSERT(strUniqId, strTask)
                        If StrLclRet(0) = "-1" Then
                            Dim ds2 As New DataSet
                            Dim dtGrid1 As New DataTable
                            ds2 = objTDll.FnXMLToDS(StrLclRet(1), "")
                            dtGrid1 = New DataTable
                            dtGrid1.Columns.Add("DataGrid1", strTask.GetType())
                            Dim tab1row As DataRow = dtGrid1.NewRow()
                            dtGrid1.Rows.Add(tab1row)
                            Dim dt As New DataTable
                            Dim ds1 As New DataSet
                            dt = ds2.Tables(0).Copy()
                            ds1.Tables.Add(dt)
                            ds1.Tables(0).TableName = "ITEMDET"
                            ds1.DataSetName = "NewDataSet"
                            ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objTDll.FnXMLInAttrFrmt(ds1)
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Else
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            StrLclRet(0) = "1"
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Return StrLclRet
                        End If
                    End If
                    If ds.Tables("TBLCONTROL").Rows(0).Item("Option") = "Inward" Then
                        StrLclRet = ObjDAl.FnPRD_IWGRDINSERT(strUniqId, strTask)
                        If StrLclRet(0) = "-1" Then
                            Dim ds3 As New DataSet
                            Dim dtGrid2 As New DataTable
                            ds3 = objTDll.FnXMLToDS(StrLclRet(1), "")
                            dtGrid2 = New DataTable
                            dtGrid2.Columns.Add("DataGrid1", strTask.GetType())
                            Dim rwGrid2 As DataRow = dtGrid2.NewRow()
                            dtGrid2.Rows.Add(rwGrid2)
                            Dim dt2 As New DataTable
                            Dim ds2 As New DataSet
                            dt2 = ds3.Tables(0).Copy()
                            ds2.Tables.Add(dt2)
                            ds2.Tables(0).TableName = "ITEMDET"
                            ds2.DataSetName = "NewDataSet"
                            ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid2") = objTDll.FnXMLInAttrFrmt(ds2)
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                        Else
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            StrLclRet(0) = "1"
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Return StrLclRet
                        End If

                    End If

                Case "M"
                    StrLclRet = ObjBL.FnChkPurpose(strUniqId, strMainval, strErrMsg, strlang)
                    If StrLclRet(0) = "0" Then
                        strErrMsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Exit Select
                    End If
                    StrLclRet = objuna.FnFetchFrmUnAuth(strUniqId, strMenuId, strMainval, StrBrId)
                    If StrLclRet(0) = "-1" Then
                        ds = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                        Dim dsRecStauts As New DataSet
                        StrLclRet = ObjDAl.FnFetchRecStatus(strUniqId, strMainval)
                        If StrLclRet(0) = "1" Then
                            dsRecStauts = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStauts.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStauts.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStauts.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(0) = "-1"
                        ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Exit Select
                    End If
                    StrLclRet = ObjDAl.FnSelect(strUniqId, strMainval, ds)
                    Dim dsRecStatus As New DataSet
                    StrLclRet = ObjDAl.FnFetchRecStatus(strUniqId, strMainval)
                    If StrLclRet(0) = "1" Then
                        dsRecStatus = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecStatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecStatus.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecStatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Case "U"
                    StrLclRet = objuna.FnGETUnAuth(strUniqId, strPKID)
                    ds = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Case "V"
                    StrLclRet = ObjDAl.FnGetView(strUniqId, strMainval, ds)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, StrLclRet(1), "Validation", objTDll.FNReadResource(StrLclRet(1), strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                Case "G"
                    StrLclRet = objdraft.FnGetDraft(strUniqId, strPKID)
                    ds = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds = objTDll.FnXMLToDS(ds.Tables(0).Rows(0).Item("XmlStr"), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Case "H"
                    Dim dthistory As New DataTable
                    StrLclRet = ObjDAl.FnSelectHistory(strUniqId, strPKID, ds)
                    If StrLclRet(0) = "-1" Then
                        ObjWELNONO.FnReturnRecStatusEnt(strUniqId, strlang, strMenuId, strMainval, ColnEntVar, strMode, StrBrId, "N", "N")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If

            End Select
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '********************************************************************DELETE*****************************************************************************

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal allowoverride As Boolean)
        Try
            FnAssgnEnvVar(strXml, ColnEntVar, ds)
            strconn = objBbkConfig.GetCnStr
            objtxn.FuncCreateConnection(strUniqId, strconn)
            objtxn.FuncBeginTransaction(strUniqId, UdtTransactionLevel.ReadCommitted)
            StrLclRet = objuna.FnDelUnAuthRecs(strUniqId, strMenuId, strMainval, strlang)
            If StrLclRet(0) = "-1" Then
                StrLclRet = ObjDAl.FnDelete(strUniqId, strMainval)
                If StrLclRet(0) = "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                End If
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Else
                StrLclRet(0) = "0"
                strErrMsg = StrLclRet(1)
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(strUniqId)
            Else
                objtxn.FuncRollbackTransaction(strUniqId)
            End If
            objtxn.FuncCloseConnection(strUniqId)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncRollbackTransaction(strUniqId)
            Throw ex
        Finally
            objtxn.FuncCloseConnection(strUniqId)
        End Try

    End Function

    Public Function FnInitPage(ByVal strXml As String, ByVal allowoverride As Boolean) As String()

        Try
            ds.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            Dim dsXMLContent As New DataSet
            Dim dsBrId As New DataSet
            Dim dsUsrId As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsUsrId, strErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dsBrId, dsXMLContent, strErrMsg)
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dsBrId.Tables(0).Rows(0).Item("evBrId")

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "LowLevel")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return StrLclRet
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    '*****************************************************************************************************************
    '***************************************************FUNCTION TO FILL LIST ITEM************************************************
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim clnName As Collection
        Dim coln As New Collection
        clnName = New Collection
        Dim strListItems As String
        Dim dsList As New DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select

            ObjWELNONO.FuncInitComp()
            dsList = ObjWELNONO.FnRtnListItem(strUniqId, strPurpose, clnName, coln)
            strListItems = objTDll.FnDSToXML(dsList)
            strListItems = strListItems


        Catch ex As Exception
            Throw
        Finally
            dsList = Nothing
        End Try

        Return strListItems


    End Function

    '****************************************************************************************************************
    '**************************************************PROCEDURE FOR MESSAGE ASSIGNMENT********************************


    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            Dim dsBrId As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsBrId, DS, strErrMsg)
            strScrID = dsBrId.Tables(0).Rows(0).Item("evScrId")
            Dim strUsrId As String = dsBrId.Tables(0).Rows(0).Item("evUsrId")
            strlang = dsBrId.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOptrnId = dsBrId.Tables(0).Rows(0).Item("evOprtnTag")
            strMenuId = dsBrId.Tables(0).Rows(0).Item("evMnuId")
            strCrtdDt = dsBrId.Tables(0).Rows(0).Item("evBusnsDt")
            strLoginTime = dsBrId.Tables(0).Rows(0).Item("evDateTime")
            strUniqId = strUsrId + strScrID + strLoginTime
            strUniqId = Replace(strUniqId, " ", "")
            StrBrId = dsBrId.Tables(0).Rows(0).Item("evBrId")
            strconn = objBbkConfig.GetCnStr
        Catch ex As Exception
            Throw
        End Try

    End Function

    '****************************************************************************************************************
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctlName As String, ByVal EventName As String, ByVal allowoverride As Boolean)

        Try
            Dim StrLclRet(2) As String
            Dim dsEvt As New DataSet
            Dim dsxmlContent As New DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
            Select Case ctlName
                Case "BTNUpdGrd"
                    Dim dtGrid1 As New DataTable
                    dtGrid1 = New DataTable
                    dtGrid1.Columns.Add("DataGrid1", Type.GetType("System.String"))
                    Dim dtoldGrid1 As New DataTable
                    Dim dts As New DataTable
                    Dim dsGrid1 As New DataSet
                    Dim dsoldGrid1 As New DataSet


                    dsGrid1.DataSetName = "NewDataSet"
                    dsGrid1 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")

                    dsGrid1.Tables(0).TableName = "ITEMDET"
                    dsGrid1.DataSetName = "NewDataSet"

                    Dim rowcount As Long = dsGrid1.Tables(0).Rows.Count - 1
                    For i As Long = 0 To rowcount
                        If dsGrid1.Tables(0).Rows(i)("Rownum") = ds.Tables("TBLCONTROL").Rows(0)("Rownum") Then
                            dsGrid1.Tables(0).Rows(i)("Type") = ds.Tables("TBLCONTROL").Rows(0)("Type")
                            dsGrid1.Tables(0).Rows(i)("Purpose") = ds.Tables("TBLCONTROL").Rows(0)("Purpose")
                            dsGrid1.Tables(0).Rows(i)("GLHeadId") = ds.Tables("TBLCONTROL").Rows(0)("GLHeadId")
                            dsGrid1.Tables(0).Rows(i)("Details") = ds.Tables("TBLCONTROL").Rows(0)("Details")
                        End If
                    Next

                    Dim tab1row As DataRow = dtGrid1.NewRow()
                    dtGrid1.Rows.Add(tab1row)
                    dtGrid1.Rows(0).Item("DataGrid1") = objTDll.FnXMLInAttrFrmt(dsGrid1)

                    ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objTDll.FnXMLInAttrFrmt(dsGrid1)
                    dsxmlContent = dsGrid1.Copy()
                Case "BTNUpdGrd1"
                    Dim dtGrid2 As New DataTable
                    dtGrid2 = New DataTable
                    dtGrid2.Columns.Add("DataGrid2", Type.GetType("System.String"))
                    Dim dtoldGrid2 As New DataTable
                    Dim dts2 As New DataTable
                    Dim dsGrid2 As New DataSet
                    Dim dsoldGrid2 As New DataSet


                    dsGrid2.DataSetName = "NewDataSet"
                    dsGrid2 = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("DataGrid2"), "")

                    dsGrid2.Tables(0).TableName = "ITEMDET"
                    dsGrid2.DataSetName = "NewDataSet"

                    Dim rowcount2 As Long = dsGrid2.Tables(0).Rows.Count - 1
                    For i As Long = 0 To rowcount2
                        If dsGrid2.Tables(0).Rows(i)("Rownum") = ds.Tables("TBLCONTROL").Rows(0)("Rownum") Then
                            dsGrid2.Tables(0).Rows(i)("Type") = ds.Tables("TBLCONTROL").Rows(0)("Type")
                            dsGrid2.Tables(0).Rows(i)("Purpose") = ds.Tables("TBLCONTROL").Rows(0)("Purpose")
                            dsGrid2.Tables(0).Rows(i)("GLHeadId") = ds.Tables("TBLCONTROL").Rows(0)("GLHeadId")
                            dsGrid2.Tables(0).Rows(i)("Details") = ds.Tables("TBLCONTROL").Rows(0)("Details")
                        End If
                    Next

                    Dim tab2row As DataRow = dtGrid2.NewRow()
                    dtGrid2.Rows.Add(tab2row)
                    dtGrid2.Rows(0).Item("DataGrid2") = objTDll.FnXMLInAttrFrmt(dsGrid2)

                    ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid2") = objTDll.FnXMLInAttrFrmt(dsGrid2)
                    dsxmlContent = dsGrid2.Copy()
            End Select
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
