Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the approval levels screen: the approvals each screen and operation of a
    ''' branch needs (SAM_tBusnsOprtnLvls, one row a screen and operation, history
    ''' SAM_tBusnsOprtnLvls_H, one version a HistPKID), and the customer and defaulters-list rows
    ''' (CUS_tCusMst, LON_tDefaultersList) the screen reads and deletes. The levels come as ITEMDET
    ''' grid rows (ScreenId, OperationID, ApprvLvls, AllowOverride), either as markup in the screen
    ''' XML or as the text of TBLCONTROL.GrdAprvlLvls_GrdXml.
    ''' </summary>
    Public Class clsDAL_OprtnLvls
        Inherits clsDAL_A_CTransferMapping_Add

        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tBusnsOprtnLvls"
        Protected Overrides ReadOnly Property StrKeyCols As String() = {"BrID"}
        Protected Overrides ReadOnly Property StrRowCols As String() = {"ScreenId", "OperationID", "ApprvLvls", "AllowOverride"}
        Protected Overrides ReadOnly Property BlnSrlNo As Boolean = False
        Protected Overrides ReadOnly Property StrOrder As String = """ScreenId"", ""OperationID"""

        ''' <summary>
        ''' Writes the grid's levels of the branch. On a menu without approval, or with IntAppTag 1,
        ''' they are stored as approved; otherwise a new level waits for approval and a stored one
        ''' keeps its values, marked as changed. "-1" and a message block with P001 (modify) or P006.
        ''' </summary>
        Public Function FnInsApprvlLvl(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrXml As String, ByVal StrDt As String, ByVal StrUsrId As String, ByVal StrAlwOvrd As String, ByVal StrApp As String, ByVal IntAppTag As Integer, ByVal StrAllowOverride As String, ByVal StrMode As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim BlnApproved As Boolean = IntAppTag = 1 OrElse objuna.FnChkApprv(StrUnqId, StrMnuId)(0) = "0"
            FnPutRows(StrUnqId, ds, BlnApproved, StrUsrId, StrDt)
            Dim StrCode As String = If(StrMode = "MC", "P001", "P006")
            Return {"-1", objXMLMsg.FuncAppendMessage("", StrCode, "PROCESS", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function

        ''' <summary>
        ''' The stored levels' side of an approval or rejection. StrApp "R" marks the branch's levels
        ''' as rejected (those never approved; the others only lose their change mark); otherwise
        ''' the XML's levels are stored as approved, the old ones going to the history first when
        ''' the menu keeps history. "-1" when the branch has levels, else "0".
        ''' </summary>
        Public Function FnUpdApprvlLvls(ByVal StrMnuId As String, ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrDt As String, ByVal StrUsrId As String, ByVal StrAllowOverride As String, ByVal StrApp As String, ByVal IntAppTag As Integer, ByVal StrMode As String, ByVal StrLang As String) As String()
            Return FnUpdate(StrUnqId, StrXml, "", If(StrApp = "R", "N", FnIsHistory(StrUnqId, "", StrMnuId)), StrUsrId, StrDt, StrApp, "N")
        End Function

        ''' <summary>"1" and the branch's levels (table SAM_tBusnsOprtnLvls; a screen or operation given narrows them), "0" when there are none.</summary>
        Public Function Fngetdata(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrScrId As String, ByVal StrOprtnId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & " FROM """ & StrTbl & """ WHERE ""BrID"" = $1 AND ($2 = '' OR ""ScreenId"" = $2) AND ($3 = '' OR ""OperationID"" = $3) ORDER BY ""ScreenId"", ""OperationID""", StrBrId & "", StrScrId & "", StrOprtnId & "")
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            ds.Tables(0).TableName = StrTbl
            Return {"1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "1" and the history version StrPKID as the screen's history answer: its levels (table
        ''' SAM_tBusnsOprtnLvls), then LON_tDefaultersList whose Remarks name the version's
        ''' approver and date and whose AccountName is the branch's name, then an empty
        ''' CUS_tCusMst. "0" when there is no such version.
        ''' </summary>
        Public Function FnFetchHis(ByVal StrUnqId As String, ByVal StrMainVal As String, ByVal StrPKID As String) As String()
            Dim dtLvls As DataTable = FnHistRows(StrUnqId, """HistPKID""::text = $1", StrPKID & "").Copy
            If dtLvls.Rows.Count = 0 Then Return {"0", ""}
            dtLvls.TableName = StrTbl
            Dim dtRemarks As DataTable = objtxn.FuncExecuteDS(StrUnqId, "SELECT coalesce(h.""LstApprvdBy"" || ' ' || h.""LstApprvdDt"", '') AS ""Remarks"", coalesce(b.""BrName"", h.""BrID"") AS ""AccountName"" FROM """ & StrTbl & "_H"" h LEFT JOIN ""SAM_tBrMst"" b ON b.""BrId"" = h.""BrID"" WHERE h.""HistPKID""::text = $1 LIMIT 1", StrPKID).Tables(0).Copy
            dtRemarks.TableName = "LON_tDefaultersList"
            Dim ds As New DataSet
            ds.Tables.Add(dtLvls)
            ds.Tables.Add(dtRemarks)
            ds.Tables.Add("CUS_tCusMst")
            Return {"1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "-1" and the customer's MemberName (table CUS_tCusMst, one row; an unknown customer: an
        ''' empty name). Runs on the key's connection, or on one of its own when the key has none.
        ''' </summary>
        Public Function FnFetchCusDetl(ByVal StrUnqId As String, ByVal StrCusId As String) As String()
            Dim BlnOwnConn As Boolean = objtxn.FuncCreateConnection(StrUnqId, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Try
                Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT coalesce(max(""MemberName""), '') AS ""MemberName"" FROM ""CUS_tCusMst"" WHERE ""CusID"" = $1", StrCusId & "")
                ds.Tables(0).TableName = "CUS_tCusMst"
                Return {"-1", objTDll.FnDSToXML(ds)}
            Finally
                If BlnOwnConn Then objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function

        ''' <summary>"-1" when the customer's defaulters-list entry is not approved yet (so it may go), else "0".</summary>
        Public Function FnDefaltAppChk(ByVal StrUnqId As String, ByVal ObjCusId As Object) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""CusID"" FROM ""LON_tDefaultersList"" WHERE ""CusID"" = $1 AND ""Approve"" <> 'Y'", ObjCusId & "")
            Return If(ds.Tables(0).Rows.Count > 0, "-1", "0")
        End Function

        ''' <summary>"-1" when the branch's levels (a screen or operation given narrows them) have a change awaiting approval, else "0".</summary>
        Public Function FnDefseditChk(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrScrId As String, ByVal StrOprtnId As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrID"" FROM """ & StrTbl & """ WHERE ""BrID"" = $1 AND ($2 = '' OR ""ScreenId"" = $2) AND ($3 = '' OR ""OperationID"" = $3) AND ""SendtoEdit"" = 'Y' LIMIT 1", StrBrId & "", StrScrId & "", StrOprtnId & "")
            Return If(ds.Tables(0).Rows.Count > 0, "-1", "0")
        End Function

        ''' <summary>Deletes the customer's defaulters-list entry: "-1", or "0" and a message block with V017 when there is none.</summary>
        Public Function FnDelDefaultLst(ByVal StrUnqId As String, ByVal ObjCusId As Object, ByVal StrLang As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""LON_tDefaultersList"" WHERE ""CusID"" = $1", ObjCusId & "")
            If IntRows > 0 Then Return {"-1", ""}
            Return {"0", objXMLMsg.FuncAppendMessage("", "V017", "Validation", objTDll.FNReadResource("V017", StrLang, "MSG"), "")}
        End Function

        ''' <summary>The ITEMDET grid rows of a screen DataSet: a parsed table, or else the text of TBLCONTROL.GrdAprvlLvls_GrdXml (none: an empty table).</summary>
        Friend Function FnLvlRows(ByVal ds As DataSet) As DataTable
            If ds.Tables.Contains("ITEMDET") Then Return ds.Tables("ITEMDET")
            Dim dsGrid As New DataSet
            If ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Columns.Contains("GrdAprvlLvls_GrdXml") Then dsGrid = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GrdAprvlLvls_GrdXml") & "")
            Return If(dsGrid.Tables.Count > 0, dsGrid.Tables(0), New DataTable)
        End Function

        ''' <summary>The approving side of FnUpdate (through FnUpdApprvlLvls): the XML's levels are stored as approved.</summary>
        Protected Overrides Sub FnPutApproved(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal drOld As DataRow, ByVal StrUsrId As String, ByVal StrDt As String)
            FnPutRows(StrUnqId, ds, True, StrUsrId, StrDt)
        End Sub

        ''' <summary>
        ''' One grid row a screen and operation of the branch. As approved, a row is inserted or its
        ''' values replaced; otherwise a new row waits for approval and a stored one is only marked
        ''' as changed.
        ''' </summary>
        Private Sub FnPutRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal BlnApproved As Boolean, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim StrBrId As String = ds.Tables(StrTbl).Rows(0)("BrID")
            Dim StrApprove As String = If(BlnApproved, "Y", "N")
            For Each dr As DataRow In FnLvlRows(ds).Rows
                Dim ObjLvls As Object = If(dr.Table.Columns.Contains("ApprvLvls") AndAlso dr("ApprvLvls") & "" <> "", CInt(dr("ApprvLvls")), 1)
                Dim ObjOvrd As Object = If(dr.Table.Columns.Contains("AllowOverride") AndAlso dr("AllowOverride") & "" <> "", dr("AllowOverride"), "N")
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (" & StrCols & ") VALUES ($1, $2, $3, $4, $5, $6, 'N', CASE WHEN $6 = 'Y' THEN 'N' ELSE 'Y' END, $7, $8, $7, $8, CASE WHEN $6 = 'Y' THEN $7 END, CASE WHEN $6 = 'Y' THEN $8 END) " &
                                           "ON CONFLICT (""BrID"", ""ScreenId"", ""OperationID"") DO UPDATE SET ""ApprvLvls"" = CASE WHEN $6 = 'Y' THEN EXCLUDED.""ApprvLvls"" ELSE """ & StrTbl & """.""ApprvLvls"" END, ""AllowOverride"" = CASE WHEN $6 = 'Y' THEN EXCLUDED.""AllowOverride"" ELSE """ & StrTbl & """.""AllowOverride"" END, " &
                                           """Approve"" = CASE WHEN $6 = 'Y' THEN 'Y' ELSE """ & StrTbl & """.""Approve"" END, ""Reject"" = 'N', ""SendtoEdit"" = CASE WHEN $6 = 'Y' THEN 'N' ELSE 'Y' END, ""LstModBy"" = $7, ""LstModDt"" = $8, ""LstApprvdBy"" = CASE WHEN $6 = 'Y' THEN $7 ELSE """ & StrTbl & """.""LstApprvdBy"" END, ""LstApprvdDt"" = CASE WHEN $6 = 'Y' THEN $8 ELSE """ & StrTbl & """.""LstApprvdDt"" END",
                                           StrBrId, dr("ScreenId"), dr("OperationID"), ObjLvls, ObjOvrd, StrApprove, StrUsrId, StrDt)
            Next
        End Sub
    End Class
End Namespace
