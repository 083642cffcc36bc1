Namespace SAM.BL
    ''' <summary>Checks of the role screen: the role key given, new or existing, approved for a view.</summary>
    Public Class ClsBL_RoleAdministration
        Private objdal As New DAL.clsDAL_RoleAdministration
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' A new role: "0" and V013 when UsrRoleID is empty or V027 when the role exists, else
        ''' "-1" and the (empty) message block.
        ''' </summary>
        Public Function FnChkRole(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrRoleId As String = ds.Tables(0).Rows(0)("UsrRoleID") & ""
            If StrRoleId.Trim = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "UsrRoleID", "", ""), "")}
            End If
            If objdal.FuncGetRoleStatus(StrUnqId, StrRoleId)(0) = "-1" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V027", "Validation", objTDll.FNReadResource("V027", StrLang, "MSG"), "")}
            End If
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>An existing role: "-1" and V017 when there is no such role (the screen stops), else "0".</summary>
        Public Function FnGetRole(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            If objdal.FuncGetRoleStatus(StrUnqId, ds.Tables(0).Rows(0)("UsrRoleID") & "")(0) = "-1" Then Return {"0", StrErrMsg}
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>A role to view: "-1" when it is approved, else "0" and V017 (no role) or P019 (not yet approved).</summary>
        Public Function FnGetApprovedRole(ByVal StrUnqId As String, ByVal StrRoleId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim StrRet() As String = objdal.FuncGetRoleStatus(StrUnqId, StrRoleId)
            Dim StrCode As String = "V017"
            If StrRet(0) = "-1" Then
                If objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)("Approve") & "" = "Y" Then Return {"-1", StrErrMsg}
                StrCode = "P019"
            End If
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function
    End Class
End Namespace
