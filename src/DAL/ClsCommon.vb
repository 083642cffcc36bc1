Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>Data access that the user, role and menu screens share: user groups, menu trees and menu rights.</summary>
    Public Class ClsCommon
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ' Menus, menu trees and role rights.

        ' Users, their groups and user rights.
        ''' <summary>
        ''' The groups (roles) of the user given, each followed by |; with no user, every group that
        ''' a user has or takes as default role.
        ''' </summary>
        Public Function FuncUserGroups(ByVal StrUnqId As String, Optional ByVal strUsrId As String = Nothing) As String
            Dim ds As DataSet
            If strUsrId Is Nothing Then
                ds = objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(g, '|' ORDER BY g) || '|' FROM (SELECT DISTINCT g FROM ""SAM_tUsr"", unnest(string_to_array(""UsrGroups"", '|') || ""DefaultRoleId"") g WHERE g <> '') x")
            Else
                ds = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrGroups"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", strUsrId)
            End If
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return ds.Tables(0).Rows(0)(0) & ""
        End Function

        ''' <summary>The groups the user given does not have, each followed by |.</summary>
        Public Function FuncUserOthersGroups(ByVal StrUnqId As String, ByVal strUsrId As String) As String
            Return String.Concat(FuncUserGroups(StrUnqId).Split("|"c).Except(FuncUserGroups(StrUnqId, strUsrId).Split("|"c)).Select(Function(strG) strG & "|"))
        End Function

    End Class
End Namespace
