Namespace SAM.BL
    ''' <summary>Checks of the role rights screen: the role and menu named, rights new or existing, approved for a view.</summary>
    Public Class clsBL_RolePrivilages
        Private objdal As New DAL.ClsDAL_RolePrivilages
        Private objRoleDal As New DAL.clsDAL_RoleAdministration
        Private objComm As New DAL.ClsCommon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' A fetch (tag N or M): "0" and V031 when UserRoleId is no role or MnuId no menu, V027 when
        ''' the role already has rights on the menu for a new entry (N), V017 when it has none to
        ''' modify (M); else "-1".
        ''' </summary>
        Public Function FnRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrRoleId As String = ds.Tables(0).Rows(0)("UserRoleId") & ""
            Dim StrMnuId As String = ds.Tables(0).Rows(0)("MnuId") & ""
            If objRoleDal.FuncGetRoleStatus(StrUnqId, StrRoleId)(0) <> "-1" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "Validation", objXMLMsg.FnGetMsg("V031", StrLang, "UserRoleId", "", ""), "")}
            End If
            If objComm.GetMnuName(StrUnqId, StrMnuId) = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "Validation", objXMLMsg.FnGetMsg("V031", StrLang, "MnuId", "", ""), "")}
            End If
            Dim BlnNew As Boolean = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N"
            If (objdal.FuncGetRoleStatus(StrUnqId, StrRoleId, StrMnuId)(0) = "-1") = BlnNew Then
                Dim StrCode As String = If(BlnNew, "V027", "V017")
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
            End If
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>Rights to view: "-1" when they are approved, else "0" and V017 (none) or P019 (not yet approved).</summary>
        Public Function FnViewRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrRet() As String = objdal.FuncGetRoleStatus(StrUnqId, ds.Tables(0).Rows(0)("UserRoleId") & "", ds.Tables(0).Rows(0)("MnuId") & "")
            Dim StrCode As String = "V017"
            If StrRet(0) = "-1" Then
                If objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)("Approve") & "" = "Y" Then Return {"-1", StrErrMsg}
                StrCode = "P019"
            End If
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function
    End Class
End Namespace
