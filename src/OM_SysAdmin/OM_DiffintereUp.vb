Imports System.Xml
Imports System
Imports System.IO
Imports System.Data
Imports WELNONO.BL_SysAdmin
Imports WELNONO.DAL_SysAdmin
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.WELNONOGEN


Namespace OM_SysAdmin
Public Class OM_DiffintereUp
    Dim StrRet(2) As String : Dim StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID, strUsrID, strOPRTN, strMnuID As String
    Dim StringXml As String
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    Dim strUnqID As String
    Dim strPkid As String
    Dim StrMsgId As String
    Dim strDtTime As String
    Dim strscreenxml As String
    Dim objBSyGen As New clsWELNONOGEN
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim objXMLMsg As New clsXMLMessage
    Dim dsobj As New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim str(2) As String
    Dim StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per As String
    Dim strOptionType As String
    Dim StrCusId As String
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim strLang As String
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_DiffintereUp
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_DiffintereUp
    Dim objadd As New DAL_Address
    Dim objsys As New clsWELNONO
    Dim strbusnsdt As String
    Dim strreturn() As String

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
    Dim dsRtn As New DataSet
    Dim dsDes As New DataSet
    Dim StrEdit As String
    Dim StrBrName As String
    Dim StrBrRefCode As String
    Dim StrBrManager As String
    Dim StrDesignation As String
    Dim objTTDepr As New StrManip
    ''' <summary>
    ''' The Function to fetch a record and to display in the UI screen in view mode
    ''' </summary>
    ''' <param name="XMLStr"> To invoke the business logic, database component -  DAL.vb </param>
    ''' <returns>Returns String in XML format</returns>
    ''' <remarks>This function fetches record and to display in the UI screen in view mode</remarks> 

    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim ScrData As DataSet
        Dim sca1 As DataSet
        Dim dsData As New DataSet
        Dim CT As Integer
        Dim str As String
        Dim StrDisp() As String
        Try
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, ScrData)

            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ScrData, StrErrMsg, _ScrXmlSchema)

            Call objXMLMsg.FuncGetXMLString(XMLStr, dsData, ScrData, StrErrMsg)

            Call objDATxn.FuncCreateConnection(strUnqID, strConn)


            strscreenxml = objTheDll.FnDSToXML(ScrData)

            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")
            strScrMVal = ScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")
            Select Case strOPRTN
                Case "U"
                    strPkid = ScrData.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrDisp = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(StrDisp(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")


                    Call objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    Return StrRet
            End Select


        Catch ex As Exception
            Throw
        Finally
            Call objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim ScrData As DataSet
        Dim sca As DataSet

        Dim AutoNum As String
        Dim Unauth() As String
        Dim StrDisp() As String

        Dim dsData As New DataSet
        Dim CT As Integer
        Dim strscrmval As String

        Try


            Call FnAssgnEvToStr(XMLStr, ColnEntVar, ScrData)


            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ScrData, StrErrMsg, _ScrXmlSchema)

            Call objXMLMsg.FuncGetXMLString(XMLStr, dsData, ScrData, StrErrMsg)
            Call objDATxn.FuncCreateConnection(strUnqID, strConn)

            strscreenxml = objTheDll.FnDSToXML(ScrData)

            strscreenxml = Replace(strscreenxml, "&gt;", ">")
            strscreenxml = Replace(strscreenxml, "&lt;", "<")


            strScrMVal = ScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")

            Dim StrPurpose, Strrefnum1, strIntroDt As String


            Dim Strintro As String

            StrPurpose = ScrData.Tables("SAM_tPurpose").Rows(0)("Purpose")
            strIntroDt = ScrData.Tables("SAM_tPurpose").Rows(0)("Valuedt")
            Strintro = ScrData.Tables("SAM_tPurpose").Rows(0)("Totrows")
            Strrefnum1 = ScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")


            Select Case strOPRTN
                Case "A"
                    Call objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.How_ComPosting)
                    StrDisp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    Select Case StrDisp(0)
                        Case "1"
                            StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, StrPurpose, strIntroDt, Strrefnum1, Strintro, AutoNum, strOPRTN)
                            If StrRet(0) = "-1" Then
                                Unauth = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                Call objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                Call objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If
                            If StrRet(0) = "-1" Then
                                AutoNum = StrRet(1)

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "PROCESS", "Apporved", "")

                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ScrData, StrErrMsg)
                                Return StrRet
                            Else
                                strscrmval = "V082"
                            End If
                        Case "2"
                            strscrmval = "P003"

                        Case "3"
                            strscrmval = "P009"
                        Case "4"
                            strscrmval = "P010"
                        Case "5"
                            strscrmval = "P007"
                    End Select
                    If StrDisp(0) <> "1" Then Call objDATxn.FuncCommitTransaction(strUnqID)

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strscrmval, "PROCESS", objTheDll.FNReadResource(strscrmval, strLang, "MSG"), "")

                Case "R"
                    Call objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.How_ComPosting)

                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                    If StrLclRet(0) = "-1" Then
                        StrRet = objdal.FnInsertHdrDetl(strUnqID, strUsrID, strDtTime, StrPurpose, strIntroDt, Strrefnum1, Strintro, AutoNum, strOPRTN)
                    Else
                        StrRet = StrLclRet
                    End If


                    If StrRet(0) = "-1" Then
                        Call objDATxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")

                    Else
                        Call objDATxn.FuncRollbackTransaction(strUnqID)

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V082", "PROCESS", objTheDll.FNReadResource("V082", strLang, "MSG"), "")
                    End If
            End Select


            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ScrData, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Call objDATxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            Call objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Functio to call the events change and leave other events are handled in DELEGATE function
    ''' </summary>
    ''' <param name="xmlstr">Function consists of XML as string</param>
    ''' <param name="ctrlname">Consists of particular control name of screen</param>
    ''' <param name="Eventname">Consists of the Event name handled in UI screen</param>
    ''' <param name="filnm">Path of the file that receives the validation errors</param>
    ''' <returns>Returns the result array with the screen XML</returns>
    ''' <remarks>Function is used to handle the triggering of events related change and leave control and validates the user values.</remarks> 

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal filnm As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Dim ScrData As DataSet
        Dim dsData As New DataSet
        Dim DS1 As DataSet
        Dim str, strValueDate As String
        Dim sw As StreamWriter
        Dim strFilename As String
        Dim fs As FileStream
        Dim StrID As String
        Try


            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ScrData)

            Call objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ScrData, StrErrMsg, _ScrXmlSchema)

            Call objXMLMsg.FuncGetXMLString(xmlstr, dsData, ScrData, StrErrMsg)


            Call objDATxn.FuncCreateConnection(strUnqID, strConn)


            strscreenxml = objTheDll.FnDSToXML(ScrData)
            strValueDate = ScrData.Tables("SAM_tPurpose").Rows(0)("Valuedt")

            strScrMVal = ScrData.Tables("SAM_tPurpose").Rows(0)("Purpose") + "|" + ScrData.Tables("SAM_tPurpose").Rows(0)("DPurpose")


            Select Case ctrlname
                Case "BTNBtnView"
                    strscreenxml = Replace(strscreenxml, "&gt;", ">")
                    strscreenxml = Replace(strscreenxml, "&lt;", "<")
                    StrLclRet = objdal.FnBRS_schkValueDate(strUnqID, strValueDate)
                    If StrLclRet(0) = "0" Then
                        str = clsXMLMessage.FnAssgnMsgParam("Value Date", objTheDll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", str, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ScrData, StrErrMsg)
                        Return StrLclRet
                    End If
                    strreturn = objdal.FnValidationchk(strscreenxml, strUnqID)

                    If strreturn(0) = "-1" Then
                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ScrData, StrErrMsg)

                    Else
                        fs = Nothing
                        If File.Exists(filnm) = True Then
                            File.Delete(filnm)
                        End If
                        If File.Exists(filnm) = False Then
                            fs = File.Create(filnm)
                            Using fs
                            End Using
                        End If
                        DS1 = objTheDll.FnXMLToDS(strreturn(1), "")
                        Dim Str1 As String
                        Dim totRow As Integer
                        If DS1.Tables(0).Rows.Count > 0 Then

                            totRow = DS1.Tables(0).Rows.Count

                        End If
                        str = clsXMLMessage.FnAssgnMsgParam(totRow.ToString, objTTDepr.FNReadResource("V002", strLang, "MSG"))
                        If File.Exists(filnm) = True Then

                            For linecount As Integer = 0 To totRow - 1

                                str = str + "\n" + "Acctid:" + DS1.Tables(0).Rows(linecount)("Acctid") + "|" + "Row Number:" + DS1.Tables(0).Rows(linecount)("RowNumber")

                                Str1 = "Acctid:" + DS1.Tables(0).Rows(linecount)("Acctid") + "|" + "Row Number:" + DS1.Tables(0).Rows(linecount)("RowNumber")


                                sw = File.AppendText(filnm)

                                sw.WriteLine(Str1)


                                sw.Close()
                            Next

                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", str, "")

                        strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ScrData, StrErrMsg)

                    End If


            End Select

            If ctrlname = "BTNBtnUpload" Then

                StrDispFld = ""
                If _ParentMnuId <> "" Then
                    strreturn = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                    If strreturn(0) = "0" Then
                        strreturn = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                        If strreturn(0) = "-1" Then
                            strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                            If strreturn(0) <> "-1" Then
                                StrID = "0"
                            End If
                        Else
                            StrID = "0"
                        End If
                    Else
                        strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                        If strreturn(0) <> "-1" Then
                            StrID = "0"
                        End If
                    End If
                Else
                    strreturn = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                    If strreturn(0) <> "-1" Then
                        StrID = "0"
                    End If
                End If
                strreturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ScrData, StrErrMsg)
            End If


            Return strreturn

        Catch ex As Exception
            Throw
        Finally
            Call objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Delete function call for deleting the existing record
    ''' </summary>
    ''' <param name="strXML">DB handling Component- DAL.vb</param>
    ''' <returns>Functioncontains XML in string format</returns>
    ''' <remarks>Used to delete the existing record present in the database</remarks> 

    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)


    End Function


    ''' <summary>
    ''' Function to call at page initialization 
    ''' </summary>          
    ''' <param name="strxml">Function contains XML in a string format</param>
    ''' <returns>Returns string in XML format</returns>
    ''' <remarks>Function used to call at the page initialization.</remarks>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsData As New DataSet
            Dim DS As New DataSet
            Dim scrndata As New DataSet
            Dim StrPageRet(2) As String


            dsData.DataSetName = "DETAIL"

            Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsData, StrErrMsg, _ScrXmlSchema)

            Call objXMLMsg.FuncGetXMLString(strxml, DS, dsData, StrErrMsg)

            dsData.Tables("SAM_tPurpose").Rows(0)("Valuedt") = objBSGen.FnRtnEntColValue(ColnEntVar, "EVBUSNSDT")


            StrPageRet(0) = "-1"
            StrPageRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsData, StrErrMsg)
            Return StrPageRet

        Catch ex As Exception
            Throw
        End Try


    End Function


    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Try
            Dim DSBrCat As New DataSet
            Dim DS As New DataSet
            Dim strcatcode As String
            With objSeqGen
                DS = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If DS.Tables(0).Rows.Count > 0 Then
                    strcatcode = DS.Tables(0).Rows(0)("Value")
                    FnGetAutoNum = strcatcode
                    Exit Function
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            'This function will read the event parameters and assigns the
            'variables.
            Dim DS1 As New DataSet
            Call objXMLMsg.FuncGetXMLString(strXML, DS1, DS, StrErrMsg)


            strScrID = DS1.Tables(0).Rows(0)("evScrId")
            strUsrID = DS1.Tables(0).Rows(0)("evUsrId")
            strLang = DS1.Tables(0).Rows(0)("evUsrBrwLang")
            strOPRTN = DS1.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DS1.Tables(0).Rows(0)("evMnuId")
            strbusnsdt = DS1.Tables(0).Rows(0)("evBusnsDt")
            strDtTime = DS1.Tables(0).Rows(0)("evDateTime")
            strUnqID = strUsrID + strScrID + strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = DS1.Tables(0).Rows(0)("evBrId")
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim Ct As Integer
            DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, Type.GetType("System.String"))
            For Ct = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tBrMst").Rows(Ct)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)


        Try
            Dim DSBrCat As New DataSet
            Dim DS As New DataSet
            Dim strcatcode As String

            With objSeqGen


                DS = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then

                        strcatcode = DS.Tables(0).Rows(0)("Value")

                        DSBrCat = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strcatcode, strPurpose, "", strBrID), "")
                        If DSBrCat.Tables(0).Rows(0)("Changed") <> "0" Then
                            strcatcode = DSBrCat.Tables(0).Rows(0)("Value")
                        End If
                        FnSetAutoNum = strcatcode
                        Exit Function
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim clnLstItmText As New Collection
        Dim clnLstItmVal As New Collection
        Dim strRtnXML As String
        Dim dsList As New DataSet
        Try

            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)

            Call objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select
            Call objsys.FuncInitComp()
            'get list items from middle
            dsList = objsys.FnRtnListItem(strUnqID, strPurpose, clnLstItmVal, clnLstItmText)
            strRtnXML = objTheDll.FnDSToXML(dsList)
            strRtnXML = strRtnXML
        Catch ex As Exception
            Throw
        Finally
            dsList = Nothing
        End Try
        Return strRtnXML
    End Function

    ''' <summary>
    ''' variable used for passing parent screen ID to the child screen based on the child screen variable , s used to inherit the parent to the child
    ''' </summary>
    ''' <remarks>This variable is a parameter used for passing parent screen ID to the child screen based on the child screen, this variable
    ''' is used to inherit the parent screen to child screen</remarks>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' variable used for passing parent menu ID to the child menu based on the child menu variable , it is used to inherit the parent menu to the child
    ''' </summary>
    ''' <remarks>This variable is parameter used for passing parent screen ID to the child screen based on the child screen, this variable
    ''' is used to inherit the parent screen to child screen</remarks>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' variable used for passing parent XML to the child as a string, once invoke it can carry the whole entry form parameter for the child screen
    ''' </summary>
    ''' <remarks>The variable is used for passing parent XML from parent screen to child screen in XML or string format
    ''' Which is used to pass the values from parent screen to child screen in XML or string format</remarks>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' containg the screen XML schema structural details as string
    ''' </summary>
    ''' <remarks>This variable is a property which contains the screen XML schema of the structural details which is in string format.</remarks>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' varibale contains the screen XML caption in string format corresponding to the screen
    ''' </summary>
    ''' <remarks>The variable is a property cotaining the screen XML caption of the screen, use to display the respective caption of the screen in string format</remarks>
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
