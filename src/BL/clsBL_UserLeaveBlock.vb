Namespace SAM.BL
    ''' <summary>
    ''' Checks of the user leave block screen: the user checks of user administration, and the
    ''' leave's dates (FromDate, ToDate of row 0 of the first table, as yyyy-MM-dd).
    ''' </summary>
    Public Class clsBL_UserLeaveBlock
        Inherits clsBL_UserAdministration

        ''' <summary>Both dates are given (V013) and the leave does not end before it starts (V002).</summary>
        Public Overrides Function VerifyFields(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim strLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strFrom As String = ds.Tables(0).Rows(0)("FromDate") & "", strTo As String = ds.Tables(0).Rows(0)("ToDate") & ""
            If strFrom = "" Then Return FnFail("V013", strLang, "From date")
            If strTo = "" Then Return FnFail("V013", strLang, "To date")
            If String.CompareOrdinal(strTo, strFrom) < 0 Then Return FnFail("V002", strLang, "To date")
            Return {"-1", ""}
        End Function
    End Class
End Namespace
