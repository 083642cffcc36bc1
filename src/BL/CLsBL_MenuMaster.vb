Namespace SAM.BL
    ''' <summary>Checks of the menu screen: the menu key and name, new or existing, its parent, approved for a view.</summary>
    Public Class CLsBL_MenuMaster
        Private objdal As New DAL.ClsDAL_MenuMaster
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A new menu: "0" and V013 when MnuId is empty or V027 when the menu exists, else "-1".</summary>
        Public Function FnMenuValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkMenu(StrUnqId, StrXml, True)
        End Function

        ''' <summary>A menu to modify: "0" and V013 when MnuId is empty or V017 when there is no such menu, else "-1".</summary>
        Public Function FnMenuValidation_Mod(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkMenu(StrUnqId, StrXml, False)
        End Function

        ''' <summary>
        ''' A save: the checks of a new menu (tag NC or GC) or of a modified one, then MnuName is
        ''' mandatory (V013) and a parent (HLevel) must be a menu (V031). "-1" when all hold.
        ''' </summary>
        Public Function FnRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrRet() As String = FnChkMenu(StrUnqId, StrXml, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "MC")
            If StrRet(0) = "0" Then Return StrRet
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            If (dr("MnuName") & "").Trim = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "MnuName", "", ""), "")}
            End If
            If dr("HLevel") & "" <> "" AndAlso objdal.FuncGetMenuStatus(StrUnqId, dr("HLevel"))(0) <> "-1" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "Validation", objXMLMsg.FnGetMsg("V031", StrLang, "HLevel", "", ""), "")}
            End If
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>A menu to view: "-1" when it is approved, else "0" and V017 (no menu) or P019 (not yet approved).</summary>
        Public Function FuncApprovedMenuId(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrRet() As String = objdal.FuncGetMenuStatus(StrUnqId, ds.Tables(0).Rows(0)("MnuId") & "")
            Dim StrCode As String = "V017"
            If StrRet(0) = "-1" Then
                If objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)("Approve") & "" = "Y" Then Return {"-1", StrErrMsg}
                StrCode = "P019"
            End If
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>MnuId given (V013), and free for a new menu (V027) or there for an old one (V017).</summary>
        Private Function FnChkMenu(ByVal StrUnqId As String, ByVal StrXml As String, ByVal BlnNew As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrMnuId As String = ds.Tables(0).Rows(0)("MnuId") & ""
            If StrMnuId.Trim = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "MnuId", "", ""), "")}
            End If
            Dim BlnExists As Boolean = objdal.FuncGetMenuStatus(StrUnqId, StrMnuId)(0) = "-1"
            If BlnExists = BlnNew Then
                Dim StrCode As String = If(BlnNew, "V027", "V017")
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
            End If
            Return {"-1", StrErrMsg}
        End Function
    End Class
End Namespace
