Namespace SAM.BL
    ''' <summary>
    ''' Checks of the role rights screen: the holder (StrHolderCol, a role) and menu named, rights new
    ''' or existing and approved for a view (the menu screen's key checks on the rights' status). The
    ''' user rights screen (clsBL_UserRightsAssign) inherits them, naming its holder.
    ''' </summary>
    Public Class clsBL_RolePrivilages
        Inherits CLsBL_MenuMaster
        Private objdal As New DAL.ClsDAL_RolePrivilages
        Private objRoleDal As New DAL.clsDAL_RoleAdministration
        Private objComm As New DAL.ClsCommon

        ''' <summary>The column of the rights' holder in the screen's row.</summary>
        Protected Overridable ReadOnly Property StrHolderCol As String = "UserRoleId"

        ''' <summary>True when the holder given exists.</summary>
        Protected Overridable Function FnHolderExists(ByVal StrUnqId As String, ByVal StrHolderId As String) As Boolean
            Return objRoleDal.FuncGetRoleStatus(StrUnqId, StrHolderId)(0) = "-1"
        End Function

        ''' <summary>What V031 names when the holder or menu (column StrCol, value StrId) is not there.</summary>
        Protected Overridable Function FnMissCaption(ByVal StrCol As String, ByVal StrId As String) As String
            Return StrCol
        End Function

        Protected Overrides Function FnStatus(ByVal StrUnqId As String, ByVal dr As DataRow) As String()
            Return objdal.FuncGetRoleStatus(StrUnqId, dr(StrHolderCol) & "", dr("MnuId") & "")
        End Function

        ''' <summary>
        ''' A fetch (tag N or M): "0" and V031 when the holder or MnuId names nothing, V027 when the
        ''' holder already has rights on the menu for a new entry (N), V017 when it has none to
        ''' modify (M); else "-1".
        ''' </summary>
        Public Overrides Function FnRecordValidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            Dim dr As DataRow = FnKeyRow(StrXml, ColnEntVar, StrErrMsg)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            If Not FnHolderExists(StrUnqId, dr(StrHolderCol) & "") Then Return FnChkFail(StrErrMsg, "V031", StrLang, FnMissCaption(StrHolderCol, dr(StrHolderCol) & ""))
            If objComm.GetMnuName(StrUnqId, dr("MnuId") & "") = "" Then Return FnChkFail(StrErrMsg, "V031", StrLang, FnMissCaption("MnuId", dr("MnuId") & ""))
            Return FnChkNew(StrUnqId, StrXml, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N")
        End Function
    End Class
End Namespace
