Namespace SAM.BL
    ''' <summary>Checks of the user rights screen: the user and menu named (UserId, MnuId of row 0), rights new or existing, approved for a view.</summary>
    Public Class clsBL_UserRightsAssign
        Inherits clsBL_UserAdministration
        Private objDALPrv As New DAL.ClsDAL_UserPrivilages
        Private objDALUsr As New DAL.clsDAL_UserAdministration
        Private objComm As New DAL.ClsCommon

        ''' <summary>
        ''' A fetch (tag N or M): "0" and V031 when UserId is no user or MnuId no menu, V027 when the
        ''' user already has rights on the menu for a new entry (N), V017 when there are none to
        ''' modify (M); else "-1".
        ''' </summary>
        Public Function FnRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrUserId As String = ds.Tables(0).Rows(0)("UserId") & "", StrMnuId As String = ds.Tables(0).Rows(0)("MnuId") & ""
            If objDALUsr.FuncGetUserStatus(StrUnqId, StrUserId)(0) <> "-1" Then Return FnFail("V031", StrLang, "User " & StrUserId)
            If objComm.GetMnuName(StrUnqId, StrMnuId) = "" Then Return FnFail("V031", StrLang, "Menu " & StrMnuId)
            Dim BlnNew As Boolean = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N"
            If (objDALPrv.FuncGetUserStatus(StrUnqId, StrUserId, StrMnuId)(0) = "-1") = BlnNew Then Return FnFail(If(BlnNew, "V027", "V017"), StrLang, "")
            Return {"-1", ""}
        End Function

        ''' <summary>Rights to view: "-1" when they are approved, else "0" and V017 (none) or P019 (not yet approved).</summary>
        Public Function FnViewRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim StrRet() As String = objDALPrv.FuncGetUserStatus(StrUnqId, ds.Tables(0).Rows(0)("UserId") & "", ds.Tables(0).Rows(0)("MnuId") & "")
            If StrRet(0) <> "-1" Then Return FnFail("V017", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "")
            If New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(StrRet(1)).Tables(0).Rows(0)("Approve") & "" <> "Y" Then Return FnFail("P019", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "")
            Return {"-1", ""}
        End Function
    End Class
End Namespace
