Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the screen master: the screens (SAM_tScrMst, keyed ScrID, which the screen
    ''' calls ScrId) and their history SAM_tScrMst_H. The saves take the screen XML with its entity
    ''' variables; the menu of the screen is its evMnuId. The save steps of a master record (new,
    ''' rejected, changed awaiting approval, applied and approved, its status, delete) serve the
    ''' business operations, UI mapping and role screens too: each names its table, key and columns.
    ''' </summary>
    Public Class clsDAL_ScreenMaster
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Protected objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Const StrCols As String = """ScrID"" AS ""ScrId"", ""ScrName"", ""TblName"", ""SchTxt"", ""KeyFlds"", ""ApprvLvl"", ""BaseTbl"", ""PrdID"""

        Public Property ScrXmlSchema As String

        ''' <summary>The master table, also the table of the screen XML's row; its history is this name with "_H".</summary>
        Protected Overridable ReadOnly Property StrTbl As String = "SAM_tScrMst"
        ''' <summary>The key column in the table and in the screen XML's row.</summary>
        Protected Overridable ReadOnly Property StrKeyCol As String = "ScrID"
        Protected Overridable ReadOnly Property StrRowKeyCol As String = "ScrId"
        ''' <summary>The columns a save writes besides the key, named alike in the row.</summary>
        Protected Overridable ReadOnly Property StrSetCols As String() = {"ScrName", "TblName", "SchTxt", "KeyFlds", "ApprvLvl", "BaseTbl", "PrdID"}
        ''' <summary>The detail table deleted with the record ("" for none).</summary>
        Protected Overridable ReadOnly Property StrDetTbl As String = "SAM_tScrFldMst"

        Protected ReadOnly Property StrKey As String
            Get
                Return " WHERE """ & StrKeyCol & """ = $1"
            End Get
        End Property

        ''' <summary>
        ''' Inserts the screen of the screen XML: approved at once when the XML carries LstApprvdBy
        ''' (a menu with no approval), else awaiting approval. StrHist is not read. "-1" and the
        ''' message block with P006, or "0" and V027 when the screen exists.
        ''' </summary>
        Public Function FuncSAM_sInsScrMst(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrHist As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables("SAM_tScrMst").Rows(0)
            Dim StrApprvBy As String = If(dr.Table.Columns.Contains("LstApprvdBy"), dr("LstApprvdBy") & "", "")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tScrMst"" (""ScrID"", ""ScrName"", ""TblName"", ""SchTxt"", ""KeyFlds"", ""ApprvLvl"", ""BaseTbl"", ""PrdID"", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") " &
                                                               "VALUES ($1, $2, $3, $4, $5, $6, $7, $8, CASE WHEN $9 = '' THEN 'N' ELSE 'Y' END, $10, $11, $10, $11, NULLIF($9, ''), CASE WHEN $9 <> '' THEN $11 END) ON CONFLICT DO NOTHING",
                                                               dr("ScrId"), dr("ScrName"), dr("TblName"), dr("SchTxt"), dr("KeyFlds"), dr("ApprvLvl"), dr("BaseTbl"), dr("PrdID"), StrApprvBy,
                                                               objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            Dim StrCode As String = If(IntRows > 0, "P006", "V027")
            Return {If(IntRows > 0, "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Process", objTDll.FNReadResource(StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>
        ''' The screen's side of a save, by StrAppNdRej: "R" follows a rejection (a screen never
        ''' approved is marked rejected); "N" (approval) applies
        ''' the screen XML and approves it, keeping the old screen in the history when the menu keeps
        ''' history; "Y" (modify) applies it the same way when the menu needs no approval, else only
        ''' marks the screen as changed. StrHist is not read. "-1" when the screen was there, else "0".
        ''' </summary>
        Public Function FuncSAM_sUpdScrMst(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrAppNdRej As String, ByVal StrHist As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim IntRows As Integer = FnUpdRecord(StrUnqId, FnScrDS(StrXml, ColnEntVar), ColnEntVar, StrAppNdRej = "R", StrAppNdRej = "Y", StrAppNdRej = "N",
                                                 FnIsHistory(StrUnqId, "", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")) = "Y")
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the screen's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetScreenStatus(ByVal StrUnqId As String, ByVal StrScrId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM """ & StrTbl & """" & StrKey, StrScrId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The screen's fields as table SAM_tScrMst, or "" when there is no such screen.</summary>
        Public Function FuncSAM_sSelScrMstDet(ByVal StrUnqId As String, ByVal StrScrId As String) As String
            Return FnScrXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & " FROM ""SAM_tScrMst""" & StrKey, StrScrId))
        End Function

        ''' <summary>The screen's fields with its approval state and audit columns, or "" when there is no such screen.</summary>
        Public Function FuncSAM_sSelScrMstDetView(ByVal StrUnqId As String, ByVal StrScrId As String) As String
            Return FnScrXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & ", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"" FROM ""SAM_tScrMst""" & StrKey, StrScrId))
        End Function

        ''' <summary>The history entry of the HistPKID given as table SAM_tScrMst (no row when there is none).</summary>
        Public Function FuncSAM_sSelScreen_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As DataSet
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & ", ""Approve"", ""LstModBy"", ""LstApprvdBy"" FROM ""SAM_tScrMst_H"" WHERE ""HistPKID""::text = $1", StrHistPKID)
            ds.DataSetName = "DETAIL"
            ds.Tables(0).TableName = "SAM_tScrMst"
            Return ds
        End Function

        ''' <summary>Deletes the record with its details (a screen with its fields).</summary>
        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrScrId As String) As String()
            If StrDetTbl <> "" Then objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrDetTbl & """" & StrKey, StrScrId)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrScrId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The screen XML as a DataSet, with its entity variables.</summary>
        Protected Function FnScrDS(ByVal StrXml As String, ByRef ColnEntVar() As Collection) As DataSet
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Return ds
        End Function

        ''' <summary>
        ''' Inserts the record of the screen XML's row (key and StrSetCols), approved at once when
        ''' the screen's menu needs no approval, then FnAfterApply. The rows inserted (0 when the key exists).
        ''' </summary>
        Protected Function FnInsRecord(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ColnEntVar() As Collection) As Integer
            Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
            Dim IntN As Integer = StrSetCols.Length + 1
            Dim ObjVals As New List(Of Object) From {dr(StrRowKeyCol)}
            ObjVals.AddRange(StrSetCols.Select(Function(StrCol) dr(StrCol)))
            ObjVals.Add(If(objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0", "Y", "N"))
            ObjVals.Add(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"))
            ObjVals.Add(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            Dim StrA As String = "$" & (IntN + 1), StrU As String = "$" & (IntN + 2), StrD As String = "$" & (IntN + 3)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & StrKeyCol & """, " & String.Join(", ", StrSetCols.Select(Function(StrCol) """" & StrCol & """")) &
                                                               ", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") VALUES (" & String.Join(", ", Enumerable.Range(1, IntN + 1).Select(Function(IntI) "$" & IntI)) &
                                                               ", " & StrU & ", " & StrD & ", " & StrU & ", " & StrD & ", CASE WHEN " & StrA & " = 'Y' THEN 'AUTO' END, CASE WHEN " & StrA & " = 'Y' THEN " & StrD & " END) ON CONFLICT DO NOTHING", ObjVals.ToArray)
            If IntRows > 0 Then FnAfterApply(StrUnqId, ds)
            Return IntRows
        End Function

        ''' <summary>
        ''' The record's side of a save: BlnReject follows a rejection (a record never approved is
        ''' marked rejected); BlnModify marks it as changed and awaiting approval when the menu needs
        ''' approval; otherwise the row's StrSetCols are applied and approved (by the user for
        ''' BlnApprove, else 'AUTO'), the old record going to the history first when BlnHist, then
        ''' FnAfterApply. The rows changed (0 when the record is not there).
        ''' </summary>
        Protected Function FnUpdRecord(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ColnEntVar() As Collection, ByVal BlnReject As Boolean, ByVal BlnModify As Boolean, ByVal BlnApprove As Boolean, ByVal BlnHist As Boolean) As Integer
            Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
            Dim StrUsr As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            If BlnReject Then Return FnRejectRec(StrUnqId, dr(StrRowKeyCol))
            If BlnModify AndAlso objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) <> "0" Then Return FnMarkEdited(StrUnqId, dr(StrRowKeyCol), StrUsr, StrDt)
            If BlnHist Then FnHistory(StrUnqId, dr(StrRowKeyCol))
            Dim IntN As Integer = StrSetCols.Length + 1
            Dim ObjVals As New List(Of Object) From {dr(StrRowKeyCol)}
            ObjVals.AddRange(StrSetCols.Select(Function(StrCol) dr(StrCol)))
            ObjVals.AddRange({If(BlnApprove, "Y", "N"), StrUsr, StrDt})
            Dim StrA As String = "$" & (IntN + 1), StrU As String = "$" & (IntN + 2), StrD As String = "$" & (IntN + 3)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET " & String.Concat(StrSetCols.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 2) & ", ")) &
                                                               """Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstModBy"" = CASE WHEN " & StrA & " = 'Y' THEN ""LstModBy"" ELSE " & StrU & " END, " &
                                                               """LstModDt"" = CASE WHEN " & StrA & " = 'Y' THEN ""LstModDt"" ELSE " & StrD & " END, ""LstApprvdBy"" = CASE WHEN " & StrA & " = 'Y' THEN " & StrU & " ELSE 'AUTO' END, ""LstApprvdDt"" = " & StrD & StrKey, ObjVals.ToArray)
            If IntRows > 0 Then FnAfterApply(StrUnqId, ds)
            Return IntRows
        End Function

        ''' <summary>Follows a rejection of the record of the key given: one never approved is marked rejected. The rows changed.</summary>
        Protected Function FnRejectRec(ByVal StrUnqId As String, ByVal ObjKey As Object) As Integer
            Return objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, ObjKey)
        End Function

        ''' <summary>Marks the record of the key given as changed by StrUsr on StrDt and awaiting approval. The rows changed.</summary>
        Protected Function FnMarkEdited(ByVal StrUnqId As String, ByVal ObjKey As Object, ByVal StrUsr As String, ByVal StrDt As String) As Integer
            Return objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, ObjKey, StrUsr, StrDt)
        End Function

        ''' <summary>Keeps the record of the key given in the history table.</summary>
        Protected Overridable Sub FnHistory(ByVal StrUnqId As String, ByVal ObjKey As Object)
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT nextval(pg_get_serial_sequence('""" & StrTbl & "_H""', 'HistPKID')), * FROM """ & StrTbl & """" & StrKey, ObjKey)
        End Sub

        ''' <summary>What an applied save writes besides the record (a screen: nothing).</summary>
        Protected Overridable Sub FnAfterApply(ByVal StrUnqId As String, ByVal ds As DataSet)
        End Sub

        Private Function FnScrXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = "SAM_tScrMst"
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
