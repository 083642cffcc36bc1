Namespace SAM.BL
    ''' <summary>Checks of the user rights screen: the role rights screen's checks on the user (UserId) and menu of row 0, read with ScrXmlSchema.</summary>
    Public Class clsBL_UserRightsAssign
        Inherits clsBL_RolePrivilages
        Private objDALPrv As New DAL.ClsDAL_UserPrivilages
        Private objDALUsr As New DAL.clsDAL_UserAdministration

        Protected Overrides ReadOnly Property StrHolderCol As String = "UserId"
        ''' <summary>
        ''' Read on each call, so a ScrXmlSchema set after construction is still used.
        ''' </summary>
        Protected Overrides ReadOnly Property StrReadSchema As String
            Get
                Return ScrXmlSchema
            End Get
        End Property

        Protected Overrides Function FnHolderExists(ByVal StrUnqId As String, ByVal StrHolderId As String) As Boolean
            ' True only when the user lookup answers "-1", meaning a user with that id is stored.
            Return objDALUsr.FuncGetUserStatus(StrUnqId, StrHolderId)(0) = "-1"
        End Function

        Protected Overrides Function FnMissCaption(ByVal StrCol As String, ByVal StrId As String) As String
            ' Any column other than MnuId is taken as the user column, e.g. ("MnuId", "M01") gives
            ' "Menu M01" and ("UserId", "U7") gives "User U7".
            Return If(StrCol = "MnuId", "Menu ", "User ") & StrId
        End Function

        Protected Overrides Function FnStatus(ByVal StrUnqId As String, ByVal dr As DataRow) As String()
            ' The rights status is keyed by both the row's UserId and its MnuId.
            Return objDALPrv.FuncGetUserStatus(StrUnqId, dr("UserId") & "", dr("MnuId") & "")
        End Function
    End Class
End Namespace
