Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the role rights screen: a role's rights on a menu (SAM_tRolePrvlg, keyed
    ''' UserRoleId|MnuId, with its history SAM_tRolePrvlg_H) and the operations they grant
    ''' (SAM_tRoleMnuOprtn). The screen sends the granted operations as OprtnNew_AssignValueAvailable,
    ''' a list "N~New|M~Modify" of which only the ids before "~" are read. The saves take the screen
    ''' XML with its entity variables; the menu of the screen is its evMnuId. The user rights screen
    ''' (ClsDAL_UserPrivilages) inherits these steps and names its own tables and key column.
    ''' </summary>
    Public Class ClsDAL_RolePrivilages
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        Public Property ScrXmlSchema As String

        ''' <summary>The rights table; its history is this name with "_H".</summary>
        Protected Overridable ReadOnly Property StrTbl As String = "SAM_tRolePrvlg"
        ''' <summary>The table of the operations the rights grant.</summary>
        Protected Overridable ReadOnly Property StrOprtnTbl As String = "SAM_tRoleMnuOprtn"
        ''' <summary>The column of the rights' holder, the key's first part (the second is MnuId).</summary>
        Protected Overridable ReadOnly Property StrHolderCol As String = "UserRoleId"
        ''' <summary>The SendtoEdit of new rights ($4 is their Approve).</summary>
        Protected Overridable ReadOnly Property StrNewEdit As String = "'N'"
        ''' <summary>The schema the screen XML is read with ("" for none).</summary>
        Protected Overridable ReadOnly Property StrReadSchema As String = ""

        Private ReadOnly Property StrKey As String
            Get
                Return " WHERE """ & StrHolderCol & """ = $1 AND ""MnuId"" = $2"
            End Get
        End Property

        ''' <summary>
        ''' Inserts the rights of the screen XML with their operations, approved at once when the
        ''' screen's menu needs no approval. StrScrId and StrHist are not read. "-1", or "0" when the
        ''' holder already has rights on the menu.
        ''' </summary>
        Public Function FunInsertPrivilages(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrHist As String, ByVal StrUsr As String, ByVal StrDt As String, ByVal StrOperation As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim dr As DataRow = FnScrRow(StrXml, ColnEntVar)
            Dim StrApprv As String = If(objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0", "Y", "N")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & StrHolderCol & """, ""MnuId"", ""BrId"", ""Approve"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") " &
                                                               "VALUES ($1, $2, $3, $4, " & StrNewEdit & ", $5, $6, $5, $6, CASE WHEN $4 = 'Y' THEN 'AUTO' END, CASE WHEN $4 = 'Y' THEN $6 END) ON CONFLICT DO NOTHING",
                                                               dr(StrHolderCol), dr("MnuId"), dr("BrId"), StrApprv, StrUsr, StrDt)
            If IntRows > 0 Then FnSetOprtns(StrUnqId, dr)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The rights' side of a save, by StrOperation: "M" marks them as changed and awaiting
        ''' approval; "R" follows a rejection (rights never approved are marked rejected); any other
        ''' ("MC" with no approval needed, "A") applies the screen XML's operations and approves
        ''' them, by StrUsr (the approver for "A"), keeping the old ones in the history when StrHist
        ''' is "Y". StrMnuId is not read. "-1" when the rights were there, else "0".
        ''' </summary>
        Public Function FunUpdatePrivilages(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrMnuId As String, ByVal StrHist As String, ByVal StrUsr As String, ByVal StrDt As String, ByVal StrOperation As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim dr As DataRow = FnScrRow(StrXml, ColnEntVar)
            Dim IntRows As Integer
            Select Case StrOperation
                Case "M"
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $3, ""LstModDt"" = $4" & StrKey, dr(StrHolderCol), dr("MnuId"), StrUsr, StrDt)
                Case "R"
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, dr(StrHolderCol), dr("MnuId"))
                Case Else
                    If StrHist = "Y" Then
                        objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT nextval(pg_get_serial_sequence('""" & StrTbl & "_H""', 'HistPKID')), p.*, (SELECT string_agg(r.""OprtnId"", '|' ORDER BY r.""OprtnId"") FROM """ & StrOprtnTbl & """ r " &
                                                   "WHERE r.""" & StrHolderCol & """ = p.""" & StrHolderCol & """ AND r.""MnuId"" = p.""MnuId"") FROM """ & StrTbl & """ p" & StrKey, dr(StrHolderCol), dr("MnuId"))
                    End If
                    IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstModBy"" = CASE WHEN $5 = 'A' THEN ""LstModBy"" ELSE $3 END, " &
                                                         """LstModDt"" = CASE WHEN $5 = 'A' THEN ""LstModDt"" ELSE $4 END, ""LstApprvdBy"" = CASE WHEN $5 = 'A' THEN $3 ELSE 'AUTO' END, ""LstApprvdDt"" = $4" & StrKey,
                                                         dr(StrHolderCol), dr("MnuId"), StrUsr, StrDt, StrOperation)
                    If IntRows > 0 Then FnSetOprtns(StrUnqId, dr)
            End Select
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the rights' SendToEdit, LstModBy, LstModDt and Approve when they exist, else "0".</summary>
        Public Function FuncGetRoleStatus(ByVal StrUnqId As String, ByVal StrRoleId As String, ByVal StrMnuId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM """ & StrTbl & """" & StrKey, StrRoleId, StrMnuId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The operations of the history entry (HistPKID) that the menu offers, as a list "M~Modify|N~New".</summary>
        Public Function FuncRoleMenuOperations(ByVal StrUnqId As String, ByVal StrHistPKID As String, ByVal StrMnuId As String) As String
            Return FnHistOprtns(StrUnqId, StrHistPKID, StrMnuId, "")
        End Function

        ''' <summary>The operations the menu offers that the history entry (HistPKID) did not grant.</summary>
        Public Function FuncOtherRoleMenuOperations(ByVal StrUnqId As String, ByVal StrHistPKID As String, ByVal StrMnuId As String) As String
            Return FnHistOprtns(StrUnqId, StrHistPKID, StrMnuId, "NOT")
        End Function

        ''' <summary>Deletes the rights with their operations: "-1", or "0" when there were none.</summary>
        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrRoleId As String, ByVal StrMnuId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrRoleId, StrMnuId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The operations of the menu that the history entry (HistPKID) granted, as a list
        ''' "M~Modify|N~New"; with StrNot "NOT", those it did not grant.
        ''' </summary>
        Protected Function FnHistOprtns(ByVal StrUnqId As String, ByVal StrHistPKID As String, ByVal StrMnuId As String, ByVal StrNot As String) As String
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(o.""OprtnId"" || '~' || o.""OprtnName"", '|' ORDER BY o.""OprtnId"") FROM ""SAM_tMnuOprtn"" mo JOIN ""SAM_tOprtnMst"" o ON o.""OprtnId"" = mo.""OprtnId"", """ & StrTbl & "_H"" h " &
                                                 "WHERE h.""HistPKID""::text = $1 AND mo.""MnuId"" = $2 AND " & StrNot & " mo.""OprtnId"" = ANY (string_to_array(coalesce(h.""Oprtns"", ''), '|'))", StrHistPKID, StrMnuId).Tables(0).Rows(0)(0) & ""
        End Function

        Private Function FnScrRow(ByVal StrXml As String, ByRef ColnEntVar() As Collection) As DataRow
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "", StrReadSchema)
            Return ds.Tables(0).Rows(0)
        End Function

        ''' <summary>Replaces the operations the rights grant with those of the screen's row.</summary>
        Private Sub FnSetOprtns(ByVal StrUnqId As String, ByVal dr As DataRow)
            Dim StrIds() As String = CStr(dr("OprtnNew_AssignValueAvailable") & "").Split("|"c).Select(Function(StrItem) StrItem.Split("~"c)(0).Trim).Where(Function(StrId) StrId <> "").ToArray
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrOprtnTbl & """" & StrKey, dr(StrHolderCol), dr("MnuId"))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrOprtnTbl & """ SELECT $1, $2, unnest($3::varchar[])", dr(StrHolderCol), dr("MnuId"), StrIds)
        End Sub
    End Class
End Namespace
