Namespace SAM.BL
    ''' <summary>
    ''' Checks of the force logout screen on the user whose session is to end: UsrId of row 0 of the
    ''' screen's second table (SAM_tUsrSession, with DUsrId the user's name).
    ''' </summary>
    Public Class BL_ForceLogout
        Inherits clsBL_UserAdministration
        Private objDALLogout As New DAL.clsDAL_ForceLogout

        ''' <summary>
        ''' "-1" when the user is given (V013), exists (V031) and has a session open (V551); else "0"
        ''' and the answer XML with the message.
        ''' </summary>
        Public Function FnIsValidInput(ByVal StrUnqId As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim strLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strUsrId As String = ds.Tables(1).Rows(0)("UsrId") & ""
            Dim strRet() As String = {"-1", ""}
            Dim strStat() As String = objDALLogout.FuncGetUserStatus(StrUnqId, strUsrId)
            If strUsrId = "" Then
                strRet = FnFail("V013", strLang, "User ID")
            ElseIf strStat(0) <> "-1" Then
                strRet = FnFail("V031", strLang, "User " & strUsrId)
            ElseIf New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strStat(1)).Tables(0).Rows(0)("LogInStatus") & "" <> "Y" Then
                strRet = FnFail("V551", strLang, "User " & strUsrId)
            End If
            If strRet(0) = "0" Then strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strRet(1))
            Return strRet
        End Function
    End Class
End Namespace
