Namespace SAM.BL
    ''' <summary>Checks of the UI mapping screen: the screen named (the menu screen's key checks on ScrID), and the business operations of its grid.</summary>
    Public Class clsBL_UIMapping
        Inherits CLsBL_MenuMaster
        Private objScrDal As New DAL.clsDAL_ScreenMaster
        Private objOprDal As New DAL.clsDAL_BusOprMaster

        Protected Overrides ReadOnly Property StrKeyTbl As String = "SAM_tBusnsOprtnUIMapng"
        Protected Overrides ReadOnly Property StrKeyCol As String = "ScrID"

        Protected Overrides Function FnStatus(ByVal StrUnqId As String, ByVal dr As DataRow) As String()
            Return objScrDal.FuncGetScreenStatus(StrUnqId, dr("ScrID") & "")
        End Function

        ''' <summary>"0" and V013 when ScrID is empty or V031 when it is no screen, else "-1".</summary>
        Public Function FnKeyvaldtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim StrRet() As String = FnChkGiven(StrXml)
            If StrRet(0) = "0" Then Return StrRet
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            Dim dr As DataRow = FnKeyRow(StrXml, ColnEntVar, StrErrMsg)
            If FnStatus(StrUnqId, dr)(0) <> "-1" Then Return FnChkFail(StrErrMsg, "V031", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "ScrID")
            Return StrRet
        End Function

        ''' <summary>The key checks, then every OprtnId of the Details_GrdXml rows must be a business operation (V031).</summary>
        Public Function FnChkValidDet(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim StrRet() As String = FnKeyvaldtn(StrUnqId, StrXml)
            If StrRet(0) = "0" Then Return StrRet
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Dim dsGrd As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") & "")
            If dsGrd.Tables.Count = 0 Then Return StrRet
            For Each drGrd As DataRow In dsGrd.Tables(0).Rows
                If objOprDal.FuncGetOprStatus(StrUnqId, drGrd("OprtnId") & "")(0) <> "-1" Then
                    Return FnChkFail(StrRet(1), "V031", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "OprtnId " & drGrd("OprtnId"))
                End If
            Next
            Return StrRet
        End Function
    End Class
End Namespace
