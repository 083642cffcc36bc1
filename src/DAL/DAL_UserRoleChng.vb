Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the user role change screen: the users of user administration, whose role
    ''' (DefaultRoleId) and groups the screen changes on the same row.
    ''' </summary>
    Public Class DAL_UserRoleChng
        Inherits clsDAL_UserAdministration
    End Class
End Namespace
