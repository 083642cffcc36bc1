Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the user rights screen: a user's own rights on a menu (SAM_tUsrPrvlg, keyed
    ''' UserId|MnuId, with its history SAM_tUsrPrvlg_H) and the operations they grant
    ''' (SAM_tUsrMnuOprtn). The screen's row (table SAM_tUsrPrvlg) sends the granted operations as
    ''' OprtnNew_AssignValueAvailable, a list "N~New|M~Modify" of which the ids before "~" are read.
    ''' The saves take the screen XML with its entity variables; the screen's menu is its evMnuId.
    ''' </summary>
    Public Class ClsDAL_UserPrivilages
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private ObjComm As New ClsCommon
        Private Const StrKey As String = " WHERE ""UserId"" = $1 AND ""MnuId"" = $2"

        Public Property ScrXmlSchema As String

        ''' <summary>The menu tree the rights are picked from (ClsCommon.FnGetXMlTreeData).</summary>
        Public Function GetXMlData(ByVal StrUnqId As String) As String
            Return ObjComm.FnGetXMlTreeData(StrUnqId)
        End Function

        ''' <summary>
        ''' Inserts the rights of the screen XML with their operations, approved at once when the
        ''' screen's menu needs no approval. "-1", or "0" when the user already has rights on the menu.
        ''' </summary>
        Public Function FunInsertPrivilages(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrMnuId As String, ByVal StrHist As String, ByVal StrUsr As String, ByVal StrDt As String, ByVal StrOperation As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim StrApprv As String = If(objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0", "Y", "N")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsrPrvlg"" (""UserId"", ""MnuId"", ""BrId"", ""Approve"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") " &
                                                               "VALUES ($1, $2, $3, $4, CASE WHEN $4 = 'Y' THEN 'N' ELSE 'Y' END, $5, $6, $5, $6, CASE WHEN $4 = 'Y' THEN 'AUTO' END, CASE WHEN $4 = 'Y' THEN $6 END) ON CONFLICT DO NOTHING",
                                                               dr("UserId"), dr("MnuId"), dr("BrId"), StrApprv, StrUsr, StrDt)
            If IntRows > 0 Then FnSetOprtns(StrUnqId, dr)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The rights' side of a save, by StrOperation: "M" marks them as changed and awaiting
        ''' approval; "R" drops the pending change, and rights never approved are marked rejected;
        ''' "MC" (no approval needed) and "A" apply the screen XML's operations and approve them, by
        ''' StrUsr (the approver for "A"), keeping the old ones in the history when StrHist is "Y".
        ''' "-1" when the rights were there, else "0".
        ''' </summary>
        Public Function FunUpdatePrivilages(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrHist As String, ByVal StrUsr As String, ByVal StrDt As String, ByVal StrOperation As String) As String()
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim IntRows As Integer
            If StrOperation = "M" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsrPrvlg"" SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $3, ""LstModDt"" = $4" & StrKey, dr("UserId"), dr("MnuId"), StrUsr, StrDt)
            ElseIf StrOperation = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsrPrvlg"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, dr("UserId"), dr("MnuId"))
            Else
                If StrHist = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsrPrvlg_H"" SELECT nextval(pg_get_serial_sequence('""SAM_tUsrPrvlg_H""', 'HistPKID')), p.*, (SELECT string_agg(u.""OprtnId"", '|' ORDER BY u.""OprtnId"") FROM ""SAM_tUsrMnuOprtn"" u " &
                                               "WHERE u.""UserId"" = p.""UserId"" AND u.""MnuId"" = p.""MnuId"") FROM ""SAM_tUsrPrvlg"" p" & StrKey, dr("UserId"), dr("MnuId"))
                End If
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUsrPrvlg"" SET ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstModBy"" = CASE WHEN $5 = 'A' THEN ""LstModBy"" ELSE $3 END, " &
                                                     """LstModDt"" = CASE WHEN $5 = 'A' THEN ""LstModDt"" ELSE $4 END, ""LstApprvdBy"" = CASE WHEN $5 = 'A' THEN $3 ELSE 'AUTO' END, ""LstApprvdDt"" = $4" & StrKey,
                                                     dr("UserId"), dr("MnuId"), StrUsr, StrDt, StrOperation)
                If IntRows > 0 Then FnSetOprtns(StrUnqId, dr)
            End If
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the rights' SendToEdit, LstModBy, LstModDt and Approve when the user has rights on the menu, else "0".</summary>
        Public Function FuncGetUserStatus(ByVal StrUnqId As String, ByVal StrUserId As String, ByVal StrMnuId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM ""SAM_tUsrPrvlg""" & StrKey, StrUserId, StrMnuId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' The operations of the menu that the history entry (HistPKID) granted, as a list
        ''' "M~Modify|N~New"; with StrNot "NOT", those it did not grant.
        ''' </summary>
        Public Function FuncUserMenuOperations_H(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrHistPKID As String, Optional ByVal StrNot As String = "") As String
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(o.""OprtnId"" || '~' || o.""OprtnName"", '|' ORDER BY o.""OprtnId"") FROM ""SAM_tMnuOprtn"" mo JOIN ""SAM_tOprtnMst"" o ON o.""OprtnId"" = mo.""OprtnId"", ""SAM_tUsrPrvlg_H"" h " &
                                                 "WHERE h.""HistPKID""::text = $2 AND mo.""MnuId"" = $1 AND " & StrNot & " mo.""OprtnId"" = ANY (string_to_array(coalesce(h.""Oprtns"", ''), '|'))", StrMnuId, StrHistPKID).Tables(0).Rows(0)(0) & ""
        End Function

        ''' <summary>The operations of the menu that the history entry (HistPKID) did not grant.</summary>
        Public Function FuncOtherUserMenuOperations_H(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrHistPKID As String) As String
            Return FuncUserMenuOperations_H(StrUnqId, StrMnuId, StrHistPKID, "NOT")
        End Function

        ''' <summary>Deletes the rights with their operations: "-1", or "0" when there were none.</summary>
        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrUserId As String, ByVal StrMnuId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tUsrPrvlg""" & StrKey, StrUserId, StrMnuId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Replaces the operations the rights grant with those of the screen's row.</summary>
        Private Sub FnSetOprtns(ByVal StrUnqId As String, ByVal dr As DataRow)
            Dim StrIds() As String = CStr(dr("OprtnNew_AssignValueAvailable") & "").Split("|"c).Select(Function(StrItem) StrItem.Split("~"c)(0).Trim).Where(Function(StrId) StrId <> "").ToArray
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tUsrMnuOprtn""" & StrKey, dr("UserId"), dr("MnuId"))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tUsrMnuOprtn"" SELECT $1, $2, unnest($3::varchar[])", dr("UserId"), dr("MnuId"), StrIds)
        End Sub
    End Class
End Namespace
