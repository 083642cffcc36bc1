Namespace SAM.BL
    ''' <summary>
    ''' Checks of the user administration screen on its user row (row 0 of the first table, keyed
    ''' UsrID). Each check answers "-1" when it passes, else "0" and the ERRMSG block that tells why.
    ''' </summary>
    Public Class clsBL_UserAdministration
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objDALUsr As New DAL.clsDAL_UserAdministration
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A new user: the UsrID is given and no user has it yet (V013, V023).</summary>
        Public Function VerifyNewUser(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Dim strUsrId As String = Nothing, strLang As String = Nothing
            Dim strRet() As String = FnReadUser(strXml, StrUnqId, strUsrId, strLang)
            If strRet(0) = "0" Then Return strRet
            If objDALUsr.FuncGetUserStatus(StrUnqId, strUsrId)(0) = "-1" Then Return FnFail("V023", strLang, "User " & strUsrId)
            Return {"-1", ""}
        End Function

        ''' <summary>A stored user: the UsrID is given and names a user (V013, V031).</summary>
        Public Function VerifyExistingUser(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Dim strUsrId As String = Nothing, strLang As String = Nothing
            Return FnReadStoredUser(strXml, StrUnqId, strUsrId, strLang, Nothing)
        End Function

        ''' <summary>As VerifyExistingUser, and the user is approved (P019).</summary>
        Public Function VerifyExistingApprovedUser(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Dim strUsrId As String = Nothing, strLang As String = Nothing, dsStat As DataSet = Nothing
            Dim strRet() As String = FnReadStoredUser(strXml, StrUnqId, strUsrId, strLang, dsStat)
            If strRet(0) = "0" Then Return strRet
            If dsStat.Tables(0).Rows(0)("Approve") & "" <> "Y" Then Return FnFail("P019", strLang, "")
            Return {"-1", ""}
        End Function

        ''' <summary>The fields of a new or changed user: the user name is given (V013).</summary>
        Public Overridable Function VerifyFields(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Return FnVerifyGiven(strXml, "UsrName", "User name")
        End Function

        ''' <summary>"-1" when the column of the request's row is given, else "0" and V013 for the caption.</summary>
        Protected Function FnVerifyGiven(ByVal strXml As String, ByVal StrCol As String, ByVal StrCaption As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            If ds.Tables(0).Rows(0)(StrCol) & "" = "" Then Return FnFail("V013", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), StrCaption)
            Return {"-1", ""}
        End Function

        ''' <summary>"0" and an ERRMSG block holding the message of the code, with its parameter put in.</summary>
        Protected Function FnFail(ByVal StrCode As String, ByVal StrLang As String, ByVal StrParam As String) As String()
            Return {"0", objXMLMsg.FuncAppendMessage("", StrCode, "Validation", objXMLMsg.FnGetMsg(StrCode, StrLang, StrParam, "", ""), StrParam)}
        End Function

        ''' <summary>Reads the UsrID and the language of the request: "0" and V013 when the UsrID is empty.</summary>
        Private Function FnReadUser(ByVal strXml As String, ByVal StrUnqId As String, ByRef strUsrId As String, ByRef strLang As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            strLang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUsrId = ds.Tables(0).Rows(0)("UsrID") & ""
            If strUsrId = "" Then Return FnFail("V013", strLang, "User ID")
            Return {"-1", ""}
        End Function

        ''' <summary>As FnReadUser, and "0" and V031 when no user has the UsrID; dsStat: the user's status.</summary>
        Private Function FnReadStoredUser(ByVal strXml As String, ByVal StrUnqId As String, ByRef strUsrId As String, ByRef strLang As String, ByRef dsStat As DataSet) As String()
            Dim strRet() As String = FnReadUser(strXml, StrUnqId, strUsrId, strLang)
            If strRet(0) = "0" Then Return strRet
            strRet = objDALUsr.FuncGetUserStatus(StrUnqId, strUsrId)
            If strRet(0) <> "-1" Then Return FnFail("V031", strLang, "User " & strUsrId)
            dsStat = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(strRet(1))
            Return {"-1", ""}
        End Function
    End Class
End Namespace
