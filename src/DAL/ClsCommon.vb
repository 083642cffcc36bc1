Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>Data access that the user, role and menu screens share: user groups, menu trees and menu rights.</summary>
    Public Class ClsCommon
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ' Menus, menu trees and role rights.
        ''' <summary>
        ''' The approved menus as the screens' tree: &lt;TREE&gt;&lt;NODE id parent text value/&gt;...&lt;/TREE&gt;,
        ''' one NODE a menu in tree order, parent "" at the top. A node's value is
        ''' "MnuId#HLevel#MnuType", so the node the user picks names the parent of a new menu first.
        ''' </summary>
        Public Function FnGetXMlTreeData(ByVal StrUnqId As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""MnuId"" AS ""id"", ""HLevel"" AS ""parent"", ""MnuName"" AS ""text"", ""MnuId"" || '#' || ""HLevel"" || '#' || ""MnuType"" AS ""value"" FROM ""SAM_tMenu"" WHERE ""Approve"" = 'Y' ORDER BY ""HLevel"", ""MenuSlNo"", ""MnuId""")
            ds.DataSetName = "TREE"
            ds.Tables(0).TableName = "NODE"
            Return objTDll.FnXMLInAttrFrmt(ds)
        End Function

        ''' <summary>The name of the menu, or "" when there is no such menu.</summary>
        Public Function GetMnuName(ByVal StrUnqId As String, ByVal StrMnuId As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""MnuName"" FROM ""SAM_tMenu"" WHERE ""MnuId"" = $1", StrMnuId)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return ds.Tables(0).Rows(0)(0) & ""
        End Function

        ''' <summary>The operations the role holds on the menu, as a list "M~Modify|N~New" ("" for none).</summary>
        Public Function FuncRoleMenuOperations(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrRoleId As String) As String
            Return FnRoleOprtns(StrUnqId, StrMnuId, StrRoleId, "")
        End Function

        ''' <summary>The operations the menu offers that the role does not hold, as a list "A~Approve|V~View".</summary>
        Public Function FuncOtherRoleMenuOperations(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrRoleId As String) As String
            Return FnRoleOprtns(StrUnqId, StrMnuId, StrRoleId, "NOT")
        End Function

        Private Function FnRoleOprtns(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrRoleId As String, ByVal StrNot As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(o.""OprtnId"" || '~' || o.""OprtnName"", '|' ORDER BY o.""OprtnId"") FROM ""SAM_tMnuOprtn"" mo JOIN ""SAM_tOprtnMst"" o ON o.""OprtnId"" = mo.""OprtnId"" " &
                                                     "WHERE mo.""MnuId"" = $1 AND " & StrNot & " EXISTS (SELECT 1 FROM ""SAM_tRoleMnuOprtn"" r WHERE r.""UserRoleId"" = $2 AND r.""MnuId"" = mo.""MnuId"" AND r.""OprtnId"" = mo.""OprtnId"")", StrMnuId, StrRoleId)
            Return ds.Tables(0).Rows(0)(0) & ""
        End Function

        ' Users, their groups and user rights.
        ''' <summary>
        ''' The groups (roles) of the user given, each followed by |; with no user, every approved
        ''' role (SAM_tRole).
        ''' </summary>
        Public Function FuncUserGroups(ByVal StrUnqId As String, Optional ByVal strUsrId As String = Nothing) As String
            Dim ds As DataSet
            If strUsrId Is Nothing Then
                ds = objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(""UsrRoleID"", '|' ORDER BY ""UsrRoleID"") || '|' FROM ""SAM_tRole"" WHERE ""Approve"" = 'Y'")
            Else
                ds = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrGroups"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", strUsrId)
            End If
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return ds.Tables(0).Rows(0)(0) & ""
        End Function

        ''' <summary>
        ''' The operations the user's own rights grant on the menu, as a list "M~Modify|N~New" ("" for
        ''' none); with StrNot "NOT", the operations the menu offers that they do not grant.
        ''' </summary>
        Public Function FuncUserMenuOperations(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrUserId As String, Optional ByVal StrNot As String = "") As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(o.""OprtnId"" || '~' || o.""OprtnName"", '|' ORDER BY o.""OprtnId"") FROM ""SAM_tMnuOprtn"" mo JOIN ""SAM_tOprtnMst"" o ON o.""OprtnId"" = mo.""OprtnId"" " &
                                                     "WHERE mo.""MnuId"" = $1 AND " & StrNot & " EXISTS (SELECT 1 FROM ""SAM_tUsrMnuOprtn"" u WHERE u.""UserId"" = $2 AND u.""MnuId"" = mo.""MnuId"" AND u.""OprtnId"" = mo.""OprtnId"")", StrMnuId, StrUserId)
            Return ds.Tables(0).Rows(0)(0) & ""
        End Function

        ''' <summary>The operations the menu offers that the user's own rights do not grant, as a list "A~Approve|V~View".</summary>
        Public Function FuncOtherUserMenuOperations(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrUserId As String) As String
            Return FuncUserMenuOperations(StrUnqId, StrMnuId, StrUserId, "NOT")
        End Function

        ''' <summary>The groups the user given does not have, each followed by |.</summary>
        Public Function FuncUserOthersGroups(ByVal StrUnqId As String, ByVal strUsrId As String) As String
            Return String.Concat(FuncUserGroups(StrUnqId).Split("|"c).Except(FuncUserGroups(StrUnqId, strUsrId).Split("|"c)).Select(Function(strG) strG & "|"))
        End Function

    End Class
End Namespace
