Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>Data access that the user, role and menu screens share: user groups, menu trees and menu rights.</summary>
    Public Class ClsCommon
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ' Menus, menu trees and role rights.

        ' Users, their groups and user rights.

    End Class
End Namespace
