Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the user rights screen: a user's own rights on a menu (SAM_tUsrPrvlg, keyed
    ''' UserId|MnuId, with its history SAM_tUsrPrvlg_H) and the operations they grant
    ''' (SAM_tUsrMnuOprtn). The steps are the role rights screen's (ClsDAL_RolePrivilages); new
    ''' rights awaiting approval are marked as changed, and the screen XML is read with ScrXmlSchema.
    ''' </summary>
    Public Class ClsDAL_UserPrivilages
        Inherits ClsDAL_RolePrivilages
        Private ObjComm As New ClsCommon

        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tUsrPrvlg"
        Protected Overrides ReadOnly Property StrOprtnTbl As String = "SAM_tUsrMnuOprtn"
        Protected Overrides ReadOnly Property StrHolderCol As String = "UserId"
        Protected Overrides ReadOnly Property StrNewEdit As String = "CASE WHEN $4 = 'Y' THEN 'N' ELSE 'Y' END"
        Protected Overrides ReadOnly Property StrReadSchema As String
            Get
                Return ScrXmlSchema
            End Get
        End Property

        ''' <summary>The menu tree the rights are picked from (ClsCommon.FnGetXMlTreeData).</summary>
        Public Function GetXMlData(ByVal StrUnqId As String) As String
            Return ObjComm.FnGetXMlTreeData(StrUnqId)
        End Function

        ''' <summary>"-1" and the rights' SendToEdit, LstModBy, LstModDt and Approve when the user has rights on the menu, else "0".</summary>
        Public Function FuncGetUserStatus(ByVal StrUnqId As String, ByVal StrUserId As String, ByVal StrMnuId As String) As String()
            Return FuncGetRoleStatus(StrUnqId, StrUserId, StrMnuId)
        End Function

        ''' <summary>
        ''' The operations of the menu that the history entry (HistPKID) granted, as a list
        ''' "M~Modify|N~New"; with StrNot "NOT", those it did not grant.
        ''' </summary>
        Public Function FuncUserMenuOperations_H(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrHistPKID As String, Optional ByVal StrNot As String = "") As String
            Return FnHistOprtns(StrUnqId, StrHistPKID, StrMnuId, StrNot)
        End Function

        ''' <summary>The operations of the menu that the history entry (HistPKID) did not grant.</summary>
        Public Function FuncOtherUserMenuOperations_H(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrHistPKID As String) As String
            Return FnHistOprtns(StrUnqId, StrHistPKID, StrMnuId, "NOT")
        End Function
    End Class
End Namespace
