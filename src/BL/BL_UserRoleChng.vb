Namespace SAM.BL
    ''' <summary>Checks of the user role change screen: the user checks of user administration, on the same row.</summary>
    Public Class BL_UserRoleChng
        Inherits clsBL_UserAdministration

        ''' <summary>The user's new role is given (V013).</summary>
        Public Overrides Function VerifyFields(ByVal strXml As String, ByVal StrUnqId As String) As String()
            Return FnVerifyGiven(strXml, "DefaultRoleId", "Role")
        End Function
    End Class
End Namespace
