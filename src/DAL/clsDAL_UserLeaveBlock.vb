Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the user leave block screen: a user's leave (SAM_tUsrLeaveBlock, BlockStatus
    ''' "B" while the block holds, one open block a user), during which the user is blocked
    ''' (SAM_tUsr.Blocked "Y"). The screen's row: UsrID, UsrName, EmpId, BrId, DefaultRoleId,
    ''' FromDate and ToDate.
    ''' </summary>
    Public Class clsDAL_UserLeaveBlock
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>"-1" and the user's UsrName, EmpId, BrId and DefaultRoleId, or "0" and an empty table.</summary>
        Public Function FnUsergetdata(ByVal StrUnqId As String, ByVal strUsrId As String) As String()
            Return FnRtnRow(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrName"", ""EmpId"", ""BrId"", ""DefaultRoleId"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", strUsrId))
        End Function

        ''' <summary>
        ''' Blocks the user of the screen's row for the leave from FromDate to ToDate, made by the
        ''' user and time given. "-1", or "0" when the user is unknown, a date is missing or the user
        ''' is already blocked for a leave.
        ''' </summary>
        Public Function FuncInsertLeaveBlock(ByVal strLeaveXml As String, ByVal StrUnqId As String, ByVal ds As DataSet, ByVal strCrtdBy As String, ByVal strCrtdDtTime As String) As String()
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Try
                objtxn.FuncExecuteNonQuery(StrUnqId, "WITH b AS (INSERT INTO ""SAM_tUsrLeaveBlock"" (""UsrId"", ""FromDate"", ""ToDate"", ""BlockStatus"", ""CrtdBy"", ""CrtdDt"") VALUES ($1, $2, $3, 'B', $4, $5) RETURNING ""UsrId"") " &
                                           "UPDATE ""SAM_tUsr"" u SET ""Blocked"" = 'Y' FROM b WHERE u.""UsrId"" = b.""UsrId""",
                                           dr("UsrID"), If(dr("FromDate") & "" = "", Nothing, dr("FromDate")), If(dr("ToDate") & "" = "", Nothing, dr("ToDate")), strCrtdBy, strCrtdDtTime)
            Catch ex As Npgsql.PostgresException When {Npgsql.PostgresErrorCodes.UniqueViolation, Npgsql.PostgresErrorCodes.ForeignKeyViolation, Npgsql.PostgresErrorCodes.NotNullViolation}.Contains(ex.SqlState)
                Return {"0", ""}
            End Try
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes the approved change of the screen's row (FromDate, ToDate) to the user's open leave
        ''' block, the user staying blocked. "-1", or "0" when the user has no open block.
        ''' </summary>
        Public Function FuncUpdateLeaveBlock(ByVal StrUnqId As String, ByVal ds As DataSet) As String()
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "WITH b AS (UPDATE ""SAM_tUsrLeaveBlock"" SET ""FromDate"" = $2, ""ToDate"" = $3 WHERE ""UsrId"" = $1 AND ""BlockStatus"" = 'B' RETURNING ""UsrId"") " &
                                                               "UPDATE ""SAM_tUsr"" u SET ""Blocked"" = 'Y' FROM b WHERE u.""UsrId"" = b.""UsrId""", dr("UsrID"), dr("FromDate"), dr("ToDate"))
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the rows when there are any, else "0" and the empty table.</summary>
        Protected Function FnRtnRow(ByVal ds As DataSet) As String()
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
