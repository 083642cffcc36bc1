' Serves an upload screen on the server side. It reads the request XML into class fields and
' DataSets, builds reply XML when the page initialises, draws sequence numbers and returns list
' items as XML. FnAssgnEvToStr copies the event header into fields and forms strUnqID, and
' FnRtnListItem calls it before using that key for its lookup. All fields, DataSets and helper
' objects belong to the instance, so values set by one call stay visible to later calls on the
' same object. FnGetAutoNum only reads the next sequence value, while FnSetAutoNum reads it and
' then writes it back.
#Region "Imports"

Imports System.Data

Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_SysAdmin
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_SysAdmin
Imports WELNONOFRW.FRW.TTDraft
Imports DAL_SysAdmin.DAL_Misc.DAL_Address
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.BS_CustMgmt.DAL_DataGen.DAL_DataGen
Imports WELNONO.DAL_WELNONO
#End Region

Namespace OM_SysAdmin
    Public Class OM_DataUpload


#Region "Declarations"

        ''' <summary>
        ''' Each array is declared with upper bound 2, so it has three slots, indices 0 to 2.
        ''' </summary>
        Dim StrRet(2), StrLclRet(2) As String
        Dim strXmlIn, strScrID, strUsrID, strOPRTN, strMnuID As String
        Dim StringXml, strScrMVal, strTblName, strConn As String
        Dim strUnqID, strPkid As String
        Dim StrMsgId, strDtTime, strscreenxml As String
        ''' <summary>
        ''' FnInitPage and FnRtnListItem pass this to FuncGetXMLString together with _ScrXmlSchema.
        ''' FnInitPage then passes it to FuncSetXMLString, so it carries the screen field values
        ''' from the parse step to the reply.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim _ScrXmlSchema As String
        Dim _ScrXmlCaption As String
        ''' <summary>
        ''' Starts as an empty ERRMSG element and is passed by every XML message call in this class.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
        ''' <summary>
        ''' With New in a multi-name Dim, each of the four names gets its own DataSet. FnRtnListItem
        ''' parses the request into ds.
        ''' </summary>
        Dim dsobj, ds, dssel, dsun As New DataSet

        Dim TxnFlag As Boolean

        Dim StrBranchId, str(2) As String

        Dim StrEffDt, StrMinsalary, StrNo_Times, StrTax_Per As String
        Dim strOptionType, StrCusId, strLang, strbusnsdt As String

        Dim _ParentMnuId As String
        Dim _ParentScrId As String
        Dim _ParentXML As String
        Dim StrOprBrId, StrDispFld As String

        Dim dsStat As New DataSet
        Dim StrRetLcl(2) As String, Ret(2) As String

        Dim dsDesc As New DataSet
        Dim StrCommitFld As String
        Dim dsRtn, dsDes As New DataSet


        Dim StrEdit, StrBrName, StrBrRefCode, StrBrManager, StrDesignation As String
        ''' <summary>
        ''' objBSyGen and objBSGen are two separate instances of the same class.
        ''' </summary>
        Dim objBSyGen As New clsWELNONOGEN
        Dim objTheDll As New StrManip
        Dim objDraft As New DAL_Draft
        Dim objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Both auto-number functions share this sequence object.
        ''' </summary>
        Dim objSeqGen As New DAComCon_SeqCreator
        Dim objuna As New TTUnAuthorized
        Dim objdal As New DAL_DataUpload
        Dim objBSGen As New clsWELNONOGEN
        Dim objBConfg As New CBS_Config
        Dim objDATxn As New DAComCon
        Dim objbl As New BL_DataUpload
        Dim objadd As New DAL_Address
        Dim objsys As New DAL_WELNONO.clsWELNONO

#End Region

#Region "Interface Functions"

        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()


        End Function

        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        End Function

        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, _
                                         Optional ByVal AllowOverride As Boolean = False) As Object


        End Function

        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

        End Function

        ''' <summary>
        ''' Parses the request XML twice, first through the screen schema into ColnEntVar and
        ''' Alldtl, then into TarRow. It then returns a three-slot array whose slot 1 holds the XML
        ''' rebuilt from ColnEntVar and Alldtl.
        ''' </summary>
        Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Dim Alldtl As New DataSet
            Dim TarRow As New DataSet
            Dim TarRow2 As New DataSet
            Dim StrInit(2) As String
            Dim StrTxt As String
            Try


                ' A DataSet uses its DataSetName as the root element when written as XML, so the
                ' name is set before anything is loaded.
                Alldtl.DataSetName = "DETAIL"

                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, Alldtl, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strxml, TarRow, Alldtl, StrErrMsg)

                ' The integer becomes the string "-1" through implicit conversion. Slot 2 is left
                ' as Nothing.
                StrInit(0) = -1
                StrInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Alldtl, StrErrMsg)
                Return StrInit

            Catch
                ' A bare Throw rethrows the exception with its original stack trace.
                Throw
            End Try
        End Function


#End Region

#Region "Internal Functions"

        ''' <summary>
        ''' Turns the GetNextValue reply into a DataSet and returns the Value column of the first
        ''' row without writing anything back. With no rows, the function falls through and returns
        ''' Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim dsGetAutoNum, dstnxtval As DataSet
            Dim strNxtAutonumVal, ua As String
            Try

                dsGetAutoNum = New DataSet
                dstnxtval = New DataSet

                With objSeqGen
                    dsGetAutoNum = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                    If dsGetAutoNum.Tables(0).Rows.Count > 0 Then
                        strNxtAutonumVal = dsGetAutoNum.Tables(0).Rows(0).Item("Value")
                        Return strNxtAutonumVal
                    End If

                End With

            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Copies the header fields of the first row of the first parsed table into class fields.
        ''' The field names are evScrId, evUsrId, evUsrBrwLang, evOprtnTag, evMnuId, evBusnsDt,
        ''' evDateTime and evBrId. Any method that reads strUnqID, strConn or the user and screen
        ''' ids depends on this call running first.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSEv As DataSet)

            Try
                Dim _dsstr As New DataSet

                objXMLMsg.FuncGetXMLString(strXML, _dsstr, DSEv, StrErrMsg)

                strScrID = _dsstr.Tables(0).Rows(0).Item("evScrId")


                strUsrID = _dsstr.Tables(0).Rows(0).Item("evUsrId")

                strLang = _dsstr.Tables(0).Rows(0).Item("evUsrBrwLang")


                strOPRTN = _dsstr.Tables(0).Rows(0).Item("evOprtnTag")


                strMnuID = _dsstr.Tables(0).Rows(0).Item("evMnuId")


                strbusnsdt = _dsstr.Tables(0).Rows(0).Item("evBusnsDt")


                strDtTime = _dsstr.Tables(0).Rows(0).Item("evDateTime")


                ' For example, user "U1", screen "S2" and time "10 30" give "U1S210 30", and
                ' removing the spaces gives "U1S21030".
                strUnqID = strUsrID + strScrID + strDtTime
                strUnqID = Replace(strUnqID, " ", "")

                StrOprBrId = _dsstr.Tables(0).Rows(0).Item("evBrId")

                ' The connection string is read again on every call.
                strConn = objBConfg.GetCnStr
            Catch ex As Exception
                Throw

            End Try

        End Function

        ''' <summary>
        ''' Adds a string column named ItmName to SAM_tBrMst and writes ItmVal into every row.
        ''' Columns.Add throws if that column name already exists.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Dim intCount As Integer
            Try

                DSet.Tables("SAM_tBrMst").Columns.Add(ItmName, System.Type.GetType("System.String"))

                ' Rows are counted on Tables(0), so the indices match SAM_tBrMst only when it is
                ' the first table.
                For intCount = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tBrMst").Rows(intCount).Item(ItmName) = ItmVal.ToString
                Next

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads the next value, passes it to SetNextValue, and returns the value that SetNextValue
        ''' reports back. For example, if Get gives 105 and Set replies with Changed "1" and Value
        ''' 106, the result is 106. If Changed is "0", the result stays 105.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim dsGetAutoNum, dstnxtval As DataSet
            Dim strNxtAutonumVal, ua As String
            Try

                dsGetAutoNum = New DataSet
                dstnxtval = New DataSet

                With objSeqGen

                    dsGetAutoNum = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                    ' If either the table or its rows are missing, the function returns Nothing.
                    If dsGetAutoNum.Tables.Count > 0 Then

                        If dsGetAutoNum.Tables(0).Rows.Count > 0 Then

                            strNxtAutonumVal = dsGetAutoNum.Tables(0).Rows(0).Item("Value")
                            dstnxtval = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strNxtAutonumVal, strPurpose, "", strBrID), "")

                            ' This compares an Object with a String, which relies on late binding.
                            If dstnxtval.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strNxtAutonumVal = dstnxtval.Tables(0).Rows(0).Item("Value")
                            End If

                            Return strNxtAutonumVal
                        End If

                    End If

                End With

            Catch
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Returns list items for strPurpose as an XML string built from the DataSet that objsys
        ''' returns. The lookup gets strUnqID and two empty collections.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Dim col1 As New Collection
            Dim col2 As New Collection
            Dim dt As DataSet
            dt = New DataSet
            Dim strXml1 As String

            Dim hshout, Hshin As Hashtable


            Try

                ' This must come before the lookup below, because it sets strUnqID.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                Select Case strPurpose
                    Case "BSOPR"


                    Case "CY"

                End Select

                ' Component setup runs again on each request, just before the lookup.
                objsys.FuncInitComp()
                dt = objsys.FnRtnListItem(strUnqID, strPurpose, col2, col1)
                strXml1 = objTheDll.FnDSToXML(dt)
                Return strXml1

            Catch ex As Exception
                Throw
            Finally
                ' This only clears the local reference, whether the call succeeds or fails.
                dt = Nothing

            End Try

        End Function


#End Region

#Region " Property Procedures "

        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property

        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
        ''' <summary>
        ''' FnInitPage and FnRtnListItem both pass this schema to FuncGetXMLString, so set it before
        ''' calling either of them.
        ''' </summary>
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

#End Region
    End Class
End Namespace
