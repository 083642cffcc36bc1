Namespace SAM.BL
    ''' <summary>Checks of the screen master: the screen key given, free for a new screen, approved for a view.</summary>
    Public Class clsBL_ScreenMaster
        Private objdal As New DAL.clsDAL_ScreenMaster
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"0" and V013 when ScrId is empty, else "-1".</summary>
        Public Function FnKeyvaldtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            If (ds.Tables("SAM_tScrMst").Rows(0)("ScrId") & "").Trim = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "ScrId", "", ""), "")}
            End If
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>A new screen: "0" and V013 when ScrId is empty or V027 when the screen exists, else "-1".</summary>
        Public Function FnChkScreen(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim StrRet() As String = FnKeyvaldtn(StrUnqId, StrXml)
            If StrRet(0) = "0" Then Return StrRet
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            If objdal.FuncGetScreenStatus(StrUnqId, ds.Tables("SAM_tScrMst").Rows(0)("ScrId") & "")(0) = "-1" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrRet(1), "V027", "Validation", objTDll.FNReadResource("V027", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
            End If
            Return StrRet
        End Function

        ''' <summary>A screen to view: "-1" when it is approved, else "0" and V017 (no screen) or P019 (not yet approved).</summary>
        Public Function FnViewRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrRet() As String = objdal.FuncGetScreenStatus(StrUnqId, ds.Tables("SAM_tScrMst").Rows(0)("ScrId") & "")
            Dim StrCode As String = "V017"
            If StrRet(0) = "-1" Then
                If objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)("Approve") & "" = "Y" Then Return {"-1", StrErrMsg}
                StrCode = "P019"
            End If
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function
    End Class
End Namespace
