Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the role screen: the roles (SAM_tRole, keyed UsrRoleID) and their history
    ''' SAM_tRole_H. Every call takes the screen XML or the key and runs on the caller's key. A role
    ''' is a master record: the steps it shares (new, rejected, changed, history, status, delete)
    ''' are the screen master's (clsDAL_ScreenMaster).
    ''' </summary>
    Public Class clsDAL_RoleAdministration
        Inherits clsDAL_ScreenMaster

        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tRole"
        Protected Overrides ReadOnly Property StrKeyCol As String = "UsrRoleID"
        Protected Overrides ReadOnly Property StrRowKeyCol As String = "UsrRoleID"
        Protected Overrides ReadOnly Property StrSetCols As String() = {"Description", "KeyFields"}
        Protected Overrides ReadOnly Property StrDetTbl As String = ""

        ''' <summary>
        ''' Inserts the role of the screen XML, approved at once when its menu (evMnuId) needs no
        ''' approval. "-1" and the message block with P006, or "0" and V027 when the role exists.
        ''' </summary>
        Public Function FuncRoleInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrIsHist As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim IntRows As Integer = FnInsRecord(StrUnqId, FnScrDS(StrXml, ColnEntVar), ColnEntVar)
            Dim StrCode As String = If(IntRows > 0, "P006", "V027")
            Return {If(IntRows > 0, "-1", "0"), objXMLMsg.FuncAppendMessage("", StrCode, "Process", objTDll.FNReadResource(StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>
        ''' The role's side of a save, by StrRecStatus: "N" applies the screen XML and approves it
        ''' (the old row goes to the history first when StrModHist is "Y"), "M" marks the role as
        ''' changed and awaiting approval, "R" follows a rejection (a role never approved is marked
        ''' rejected). "-1" when the role was there, else "0".
        ''' </summary>
        Public Function FuncRoleUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrRecStatus As String, ByVal StrModHist As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim dr As DataRow = FnScrDS(StrXml, ColnEntVar).Tables(0).Rows(0)
            Dim StrUsr As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim IntRows As Integer
            Select Case StrRecStatus
                Case "N"
                    If StrModHist = "Y" Then FnHistory(StrUnqId, dr("UsrRoleID"))
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tRole"" SET ""Description"" = $2, ""KeyFields"" = $3, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $4, ""LstApprvdDt"" = $5" & StrKey,
                                                         dr("UsrRoleID"), dr("Description"), dr("KeyFields"), StrUsr, StrDt)
                Case "M"
                    IntRows = FnMarkEdited(StrUnqId, dr("UsrRoleID"), StrUsr, StrDt)
                Case "R"
                    IntRows = FnRejectRec(StrUnqId, dr("UsrRoleID"))
            End Select
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the role's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetRoleStatus(ByVal StrUnqId As String, ByVal StrRoleId As String) As String()
            Return FuncGetScreenStatus(StrUnqId, StrRoleId)
        End Function

        ''' <summary>The role (UsrRoleID, Description) as table SAM_tRole; no row when there is none.</summary>
        Public Function FuncRoleSelect(ByVal StrUnqId As String, ByVal StrRoleId As String) As String
            Return FnRoleXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""UsrRoleID"", ""Description"" FROM ""SAM_tRole""" & StrKey, StrRoleId))
        End Function

        ''' <summary>The history entry of the HistPKID given, as table SAM_tRole.</summary>
        Public Function SelectRole_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As String
            Return FnRoleXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM ""SAM_tRole_H"" WHERE ""HistPKID""::text = $1", StrHistPKID))
        End Function

        Public Function FnDeleteRole(ByVal StrUnqId As String, ByVal StrRoleId As String) As String()
            Return FnDelete(StrUnqId, StrRoleId)
        End Function

        Private Function FnRoleXml(ByVal ds As DataSet) As String
            ds.Tables(0).TableName = "SAM_tRole"
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
