Namespace SAM.BL
    ''' <summary>
    ''' Checks of the user leave block screen: the user checks of user administration, and the
    ''' leave's dates (FromDate, ToDate of row 0 of the first table, as yyyy-MM-dd).
    ''' </summary>
    Public Class clsBL_UserLeaveBlock
        Inherits clsBL_UserAdministration

        ''' <summary>Both dates are given (V013) and the leave does not end before it starts (V002).</summary>
        Public Overrides Function VerifyFields(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Dim strRet() As String = FnVerifyGiven(strXml, "FromDate", "From date")
            If strRet(0) = "-1" Then strRet = FnVerifyGiven(strXml, "ToDate", "To date")
            If strRet(0) = "0" Then Return strRet
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            If String.CompareOrdinal(ds.Tables(0).Rows(0)("ToDate") & "", ds.Tables(0).Rows(0)("FromDate") & "") < 0 Then Return FnFail("V002", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "To date")
            Return {"-1", ""}
        End Function
    End Class
End Namespace
