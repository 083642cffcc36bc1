Namespace SAM.BL
    ''' <summary>Checks of the user role change screen: the user checks of user administration, on the same row.</summary>
    Public Class BL_UserRoleChng
        Inherits clsBL_UserAdministration

        ''' <summary>The user's new role is given (V013).</summary>
        Public Overrides Function VerifyFields(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            If ds.Tables(0).Rows(0)("DefaultRoleId") & "" = "" Then Return FnFail("V013", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "Role")
            Return {"-1", ""}
        End Function
    End Class
End Namespace
