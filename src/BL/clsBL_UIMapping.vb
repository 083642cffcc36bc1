Namespace SAM.BL
    ''' <summary>Checks of the UI mapping screen: the screen named, and the business operations of its grid.</summary>
    Public Class clsBL_UIMapping
        Private objScrDal As New DAL.clsDAL_ScreenMaster
        Private objOprDal As New DAL.clsDAL_BusOprMaster
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" and V013 when ScrID is empty or V031 when it is no screen, else "-1".</summary>
        Public Function FnKeyvaldtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrScrId As String = ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID") & ""
            If StrScrId.Trim = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "ScrID", "", ""), "")}
            End If
            If objScrDal.FuncGetScreenStatus(StrUnqId, StrScrId)(0) <> "-1" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "Validation", objXMLMsg.FnGetMsg("V031", StrLang, "ScrID", "", ""), "")}
            End If
            Return {"-1", StrErrMsg}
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
                    Return {"0", objXMLMsg.FuncAppendMessage(StrRet(1), "V031", "Validation", objXMLMsg.FnGetMsg("V031", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "OprtnId " & drGrd("OprtnId"), "", ""), "")}
                End If
            Next
            Return StrRet
        End Function
    End Class
End Namespace
