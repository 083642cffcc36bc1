Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the role screen: the roles (SAM_tRole, keyed UsrRoleID) and their history
    ''' SAM_tRole_H. Every call takes the screen XML or the key and runs on the caller's key.
    ''' </summary>
    Public Class clsDAL_RoleAdministration
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Const StrTbl As String = "SAM_tRole"
        Private Const StrKey As String = " WHERE ""UsrRoleID"" = $1"

        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the role of the screen XML, approved at once when its menu (evMnuId) needs no
        ''' approval. "-1" and the message block with P006, or "0" and V027 when the role exists.
        ''' </summary>
        Public Function FuncRoleInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrIsHist As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = "", StrUsr As String = Nothing, StrDt As String = Nothing
            Dim dr As DataRow = FnScrRow(StrXml, ColnEntVar, StrErrMsg, StrUsr, StrDt)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrApprv As String = If(objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0", "Y", "N")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""UsrRoleID"", ""Description"", ""KeyFields"", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") VALUES ($1, $2, $3, $4, $5, $6, $5, $6, CASE WHEN $4 = 'Y' THEN 'AUTO' END, CASE WHEN $4 = 'Y' THEN $6 END) ON CONFLICT DO NOTHING",
                                                               dr("UsrRoleID"), dr("Description"), dr("KeyFields"), StrApprv, StrUsr, StrDt)
            Dim StrCode As String = If(IntRows > 0, "P006", "V027")
            Return {If(IntRows > 0, "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Process", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function

        ''' <summary>
        ''' The role's side of a save, by StrRecStatus: "N" applies the screen XML and approves it
        ''' (the old row goes to the history first when StrModHist is "Y"), "M" marks the role as
        ''' changed and awaiting approval, "R" follows a rejection (a role never approved is marked
        ''' rejected). "-1" when the role was there, else "0".
        ''' </summary>
        Public Function FuncRoleUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrRecStatus As String, ByVal StrModHist As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = "", StrUsr As String = Nothing, StrDt As String = Nothing
            Dim dr As DataRow = FnScrRow(StrXml, ColnEntVar, StrErrMsg, StrUsr, StrDt)
            Dim IntRows As Integer
            Select Case StrRecStatus
                Case "N"
                    If StrModHist = "Y" Then
                        objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT nextval('""SAM_tRole_H_HistPKID_seq""'), * FROM """ & StrTbl & """" & StrKey, dr("UsrRoleID"))
                    End If
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Description"" = $2, ""KeyFields"" = $3, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $4, ""LstApprvdDt"" = $5" & StrKey,
                                                         dr("UsrRoleID"), dr("Description"), dr("KeyFields"), StrUsr, StrDt)
                Case "M"
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, dr("UsrRoleID"), StrUsr, StrDt)
                Case "R"
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, dr("UsrRoleID"))
            End Select
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the role's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetRoleStatus(ByVal StrUnqId As String, ByVal StrRoleId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM """ & StrTbl & """" & StrKey, StrRoleId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The role (UsrRoleID, Description) as table SAM_tRole; no row when there is none.</summary>
        Public Function FuncRoleSelect(ByVal StrUnqId As String, ByVal StrRoleId As String) As String
            Return FnRoleXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrRoleID"", ""Description"" FROM """ & StrTbl & """" & StrKey, StrRoleId))
        End Function

        ''' <summary>The history entry of the HistPKID given, as table SAM_tRole.</summary>
        Public Function SelectRole_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As String
            Return FnRoleXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1", StrHistPKID))
        End Function

        Public Function FnDeleteRole(ByVal StrUnqId As String, ByVal StrRoleId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrRoleId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The role row of the screen XML, with its entity variables, message block, user and date.</summary>
        Private Function FnScrRow(ByVal StrXml As String, ByRef ColnEntVar() As Collection, ByRef StrErrMsg As String, ByRef StrUsr As String, ByRef StrDt As String) As DataRow
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            StrUsr = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Return ds.Tables(0).Rows(0)
        End Function

        Private Function FnRoleXml(ByVal ds As DataSet) As String
            ds.Tables(0).TableName = StrTbl
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
