Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the user administration screen: the users (SAM_tUsr, keyed UsrId, with their
    ''' earlier versions in SAM_tUsr_H). The screen's user row is table SAM_tUsr with the columns
    ''' UsrID, UsrName, BrId (the user's branch; KeyFields, the maker's, where it is empty),
    ''' UsrRoleId_AssignValueApplicable, UsrRoleId_AssignValueAvailable (the user's groups, each ID
    ''' followed by |), DefaultRoleId, Lang, Blocked, EmpId and DEmpId.
    ''' </summary>
    Public Class clsDAL_UserAdministration
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private ObjComm As New ClsCommon
        Public Property ScrXmlSchema As String

        ''' <summary>The columns of the screen's user row, as the user fetches select them.</summary>
        Protected Overridable ReadOnly Property StrSelCols As String
            Get
                Return """UsrId"" AS ""UsrID"", ""UsrName"", ""BrId"", '' AS ""UsrRoleId_AssignValueApplicable"", '' AS ""UsrRoleId_AssignValueAvailable"", ""DefaultRoleId"", ""Lang"", ""Blocked"", ""EmpId"", ""DEmpId"""
            End Get
        End Property

        ''' <summary>
        ''' Inserts the user of the screen XML given, made by its evUsrId. A user stamped with
        ''' LstApprvdBy (a menu without approval) is approved at once; any other waits for approval.
        ''' Element 1 is the answer XML: P006, or V023 with "0" when the UsrID is taken.
        ''' </summary>
        Public Function FuncUserInsert(ByVal StrUnqId As String, ByVal strXml As String, ByVal strHistory As String, ByVal allowoverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim strLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim strApprove As String = If(dr.Table.Columns.Contains("LstApprvdBy"), "Y", "N")
            Try
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsr"" (""UsrId"", ""UsrName"", ""BrId"", ""DefaultRoleId"", ""UsrGroups"", ""Lang"", ""Blocked"", ""EmpId"", ""DEmpId"", ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") " &
                                           "VALUES ($1, $2, $3, $4, $5, $6, COALESCE($7, 'N'), $8, $9, $10, 'N', CASE WHEN $10 = 'Y' THEN 'N' ELSE 'Y' END, $11, $12, $11, $12, $13, $14)",
                                           dr("UsrID"), FnVal(dr, "UsrName"), If(FnVal(dr, "BrId"), FnVal(dr, "KeyFields")), FnVal(dr, "DefaultRoleId"), FnVal(dr, "UsrRoleId_AssignValueAvailable"), FnVal(dr, "Lang"), FnVal(dr, "Blocked"), FnVal(dr, "EmpId"), FnVal(dr, "DEmpId"), strApprove,
                                           objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"), FnVal(dr, "LstApprvdBy"), FnVal(dr, "LstApprvdDt"))
            Catch ex As Npgsql.PostgresException When ex.SqlState = Npgsql.PostgresErrorCodes.UniqueViolation
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V023", "Validation", objXMLMsg.FnGetMsg("V023", strLang, "User " & dr("UsrID"), "", ""), "")
                Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)}
            End Try
            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P006", "Process", objTDll.FNReadResource("P006", strLang, "MSG"), "")
            Return {"-1", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)}
        End Function

        ''' <summary>
        ''' The stored user's side of a save, by the flags the screens pass (strApprove, strReject):
        ''' "N","N" applies the change at once (a menu without approval); "Y","Y" marks the user as
        ''' changed and awaiting approval; "N","Y" applies the approved change (its maker in CrtdBy,
        ''' the approver in evUsrId); "R","N" drops the pending change, and a user never approved
        ''' is marked rejected. A change applied keeps the earlier version when the menu keeps history.
        ''' "-1" when the user was there, else "0".
        ''' </summary>
        Public Function FuncUserUpdate(ByVal StrUnqId As String, ByVal strXml As String, ByVal allowoverride As String, ByVal strApprove As String, ByVal strReject As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim strUsrId As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim IntRows As Integer
            If strApprove = "Y" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsr"" SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""UsrId"" = $1", dr("UsrID"), strUsrId, strLogDt)
            ElseIf strApprove = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsr"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N' WHERE ""UsrId"" = $1", dr("UsrID"))
            Else
                If FnIsHistory(StrUnqId, "", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")) = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsr_H"" SELECT nextval(pg_get_serial_sequence('""SAM_tUsr_H""', 'HistPKID')), * FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", dr("UsrID"))
                End If
                Dim ObjModBy As Object = If(strReject = "Y", FnVal(dr, "CrtdBy"), FnVal(dr, "LSTMODBY"))
                Dim ObjModDt As Object = If(strReject = "Y", FnVal(dr, "CrtdDt"), FnVal(dr, "LSTMODDT"))
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsr"" SET ""UsrName"" = $2, ""DefaultRoleId"" = $3, ""UsrGroups"" = $4, ""Lang"" = $5, ""Blocked"" = COALESCE($6, ""Blocked""), ""EmpId"" = $7, ""DEmpId"" = $8, ""LstModBy"" = $9, ""LstModDt"" = $10, ""BrId"" = COALESCE($14, ""BrId""), ""SendtoEdit"" = 'N', " &
                                                     """Approve"" = CASE WHEN $11 = 'Y' THEN 'Y' ELSE ""Approve"" END, ""Reject"" = CASE WHEN $11 = 'Y' THEN 'N' ELSE ""Reject"" END, ""LstApprvdBy"" = CASE WHEN $11 = 'Y' THEN $12 ELSE ""LstApprvdBy"" END, ""LstApprvdDt"" = CASE WHEN $11 = 'Y' THEN $13 ELSE ""LstApprvdDt"" END WHERE ""UsrId"" = $1",
                                                     dr("UsrID"), FnVal(dr, "UsrName"), FnVal(dr, "DefaultRoleId"), FnVal(dr, "UsrRoleId_AssignValueAvailable"), FnVal(dr, "Lang"), FnVal(dr, "Blocked"), FnVal(dr, "EmpId"), FnVal(dr, "DEmpId"), ObjModBy, ObjModDt, strReject, strUsrId, strLogDt, FnVal(dr, "BrId"))
            End If
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The user as the screen's SAM_tUsr table (the group lists left empty), or "" when there is none.</summary>
        Public Function FuncUserSelect(ByVal StrUnqId As String, ByVal strUsrId As String) As String
            Return FnRtnUser(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrSelCols & " FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", strUsrId))
        End Function

        ''' <summary>As FuncUserSelect, the earlier version of a user by its HistPKID.</summary>
        Public Function FuncUserSelectFrmHistory(ByVal StrUnqId As String, ByVal strHistPKID As String) As String
            Return FnRtnUser(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrSelCols & " FROM ""SAM_tUsr_H"" WHERE ""HistPKID""::text = $1", strHistPKID))
        End Function

        ''' <summary>The groups of the earlier version of a user (by its HistPKID), each followed by |.</summary>
        Public Function FuncUserGroups(ByVal StrUnqId As String, ByVal strHistPKID As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrGroups"" FROM ""SAM_tUsr_H"" WHERE ""HistPKID""::text = $1", strHistPKID)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return ds.Tables(0).Rows(0)(0) & ""
        End Function

        ''' <summary>The groups the earlier version of a user (by its HistPKID) did not have, each followed by |.</summary>
        Public Function FuncUserOthersGroups(ByVal StrUnqId As String, ByVal strHistPKID As String) As String
            Return String.Concat(ObjComm.FuncUserGroups(StrUnqId).Split("|"c).Except(FuncUserGroups(StrUnqId, strHistPKID).Split("|"c)).Select(Function(strG) strG & "|"))
        End Function

        ''' <summary>"-1" and the user's SendToEdit, LstModBy, LstModDt, Approve and LogInStatus when the user exists, else "0".</summary>
        Public Function FuncGetUserStatus(ByVal StrUnqId As String, ByVal strUsrId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"", ""LogInStatus"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", strUsrId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDeleteUser(ByVal StrUnqId As String, ByVal strUsrId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1", strUsrId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>A column's value, or Nothing (NULL) when the row has no such column or it is empty.</summary>
        Protected Shared Function FnVal(ByVal dr As DataRow, ByVal StrCol As String) As Object
            If Not dr.Table.Columns.Contains(StrCol) OrElse dr(StrCol) & "" = "" Then Return Nothing
            Return CStr(dr(StrCol))
        End Function

        Private Function FnRtnUser(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = "SAM_tUsr"
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
