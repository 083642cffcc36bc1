Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the force logout screen: the users of user administration, shown with their
    ''' session (SAM_tUsr.LogInStatus "Y" while the user has one open, LogInTime when it opened).
    ''' </summary>
    Public Class clsDAL_ForceLogout
        Inherits clsDAL_UserAdministration

        Protected Overrides ReadOnly Property StrSelCols As String
            Get
                Return MyBase.StrSelCols & ", ""LogInStatus"", ""LogInTime"""
            End Get
        End Property

        ''' <summary>
        ''' Ends the session of the user in UsrId of row 0 of the screen's second table, on the
        ''' transaction of the request's key (evMnuId, evUsrId and evLogDt). "-1" and an ERRMSG block
        ''' with P551, or "0" and E001 when the user had no session open.
        ''' </summary>
        Public Overloads Function FuncUserUpdate(ByVal strXml As String, ByVal allowoverride As String, ByVal strApprReq As String, ByVal strApprBy As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim strLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrUnqId As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId") & objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId") & objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strUsrId As String = ds.Tables(1).Rows(0)("UsrId") & ""
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsr"" SET ""LogInStatus"" = 'N', ""LogInTime"" = NULL, ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""UsrId"" = $1 AND ""LogInStatus"" = 'Y'",
                                                               strUsrId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            If IntRows = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strLang, "MSG"), "")}
            Return {"-1", objXMLMsg.FuncAppendMessage(strErrMsg, "P551", "Process", objXMLMsg.FnGetMsg("P551", strLang, "User " & strUsrId, "", ""), "")}
        End Function
    End Class
End Namespace
