Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the user leave unblock screen: lifts a user's open leave block
    ''' (SAM_tUsrLeaveBlock, BlockStatus "B" becomes "U") and unblocks the user (SAM_tUsr.Blocked "N").
    ''' </summary>
    Public Class clsDAL_UserLeaveUnBlock
        Inherits clsDAL_UserLeaveBlock

        ''' <summary>
        ''' "-1" and the user (UsrName, EmpId, BrId, DefaultRoleId, Blocked) with the open leave block
        ''' (FromDate, ToDate, BlockStatus), or "0" and an empty table when the user has none.
        ''' </summary>
        Public Function FnUsergetdataLeaveUser(ByVal StrUnqId As String, ByVal strUsrId As String) As String()
            Return FnRtnRow(objtxn.FuncExecuteDS(StrUnqId, "SELECT u.""UsrName"", u.""EmpId"", u.""BrId"", u.""DefaultRoleId"", b.""FromDate"", b.""ToDate"", b.""BlockStatus"", u.""Blocked"" FROM ""SAM_tUsr"" u JOIN ""SAM_tUsrLeaveBlock"" b ON b.""UsrId"" = u.""UsrId"" AND b.""BlockStatus"" = 'B' WHERE u.""UsrId"" = $1", strUsrId))
        End Function

        ''' <summary>
        ''' Lifts the open leave block of the user of the screen's row, by the user and at the time
        ''' given. "-1", or "0" when the user has no open block.
        ''' </summary>
        Public Function FuncModifyLeaveBlock(ByVal strScrnXml As String, ByVal StrUnqId As String, ByVal ds As DataSet, ByVal strUnBlkBy As String, ByVal dtUnBlk As Date) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "WITH b AS (UPDATE ""SAM_tUsrLeaveBlock"" SET ""BlockStatus"" = 'U', ""UnBlkBy"" = $2, ""UnBlkDt"" = $3 WHERE ""UsrId"" = $1 AND ""BlockStatus"" = 'B' RETURNING ""UsrId"") " &
                                                               "UPDATE ""SAM_tUsr"" u SET ""Blocked"" = 'N' FROM b WHERE u.""UsrId"" = b.""UsrId""",
                                                               ds.Tables(0).Rows(0)("UsrID"), strUnBlkBy, dtUnBlk.ToString("yyyy-MM-dd HH:mm:ss"))
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
