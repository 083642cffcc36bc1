Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the menu time restriction screen: the hours in which a menu may be used. The
    ''' record is a header row (SAM_tScrTimeRstrctHdr, keyed by Menu_Id) and its time windows
    ''' (SAM_tScrTimeRstrctDtl, FromTime and ToTime as HH:MM). The screen carries the windows as one
    ''' attribute-format XML string in the Address_GrdXml column of its second table. Each change
    ''' that replaces the windows first copies the old ones to SAM_tScrTimeRstrctHist under a new
    ''' HistPKID. The user time restriction screen (clsDALUTRestriction) keeps its records the same
    ''' way in its own tables.
    ''' </summary>
    Public Class clsDAL_STRestriction
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Protected StrHdr As String = "SAM_tScrTimeRstrctHdr"
        Protected StrDtl As String = "SAM_tScrTimeRstrctDtl"
        Protected StrHist As String = "SAM_tScrTimeRstrctHist"
        Protected StrKey As String = "Menu_Id"
        ''' <summary>Columns of the header that the screen sets, besides the key.</summary>
        Protected StrHdrCols() As String = {}
        ''' <summary>The query of the record's description: its one column is renamed by the screen.</summary>
        Protected StrDescSql As String = "SELECT ""MnuName"" FROM ""SAM_tMenu"" WHERE ""MnuId"" = $1"

        Public Property ScrXmlSchema As String

        ''' <summary>Adds the record of the request XML: "-1" and a P006 message block, or "0" and V027 when it exists.</summary>
        Public Function FuncSAM_sINSSTRest(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim StrUsr As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim BlnAuto As Boolean = objuna.FnChkApprv(StrUnqId, objTDll.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0"
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM """ & StrHdr & """ WHERE """ & StrKey & """ = $1", dr(StrKey)).Tables(0).Rows.Count > 0 Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V027", "VALIDATION", objTDll.FNReadResource("V027", "en-US"))}
            End If
            Dim ObjValues As New List(Of Object) From {dr(StrKey), If(BlnAuto, "Y", "N"), StrUsr, StrDt, If(BlnAuto, "AUTO", Nothing), If(BlnAuto, StrDt, Nothing)}
            ObjValues.AddRange(StrHdrCols.Select(Function(StrCol) FnCol(dr, StrCol)))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrHdr & """ (""" & StrKey & """, ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstApprvdBy"", ""LstApprvdDt""" & String.Concat(StrHdrCols.Select(Function(StrCol) ", """ & StrCol & """")) &
                                       ") VALUES (" & String.Join(", ", ObjValues.Select(Function(ObjV, IntI) "$" & (IntI + 1))) & ")", ObjValues.ToArray)
            FnInsWindows(StrUnqId, dr(StrKey), ds)
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", "en-US"))}
        End Function

        ''' <summary>
        ''' The stored record's side of a save, by the request's evOprtnTag. "MC" replaces the
        ''' windows when the menu needs no approval, else marks the record as changed (SendToEdit Y);
        ''' "A" applies the request's windows and marks the record approved; "R" drops the change
        ''' mark. "-1" when the record was there, else "0".
        ''' </summary>
        Public Function FuncSAM_sUPDSTRest(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim StrUsr As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim StrMode As String = objTDll.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim StrWhere As String = " WHERE """ & StrKey & """ = $1"
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM """ & StrHdr & """" & StrWhere, dr(StrKey)).Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Dim StrSet As String
            If StrMode = "R" Then
                StrSet = """SendToEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3"
            ElseIf StrMode = "MC" AndAlso objuna.FnChkApprv(StrUnqId, objTDll.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "-1" Then
                StrSet = """SendToEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3"
            Else
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrHist & """ (""HistPKID"", """ & StrKey & """, ""FromTime"", ""ToTime"", ""CrtdBy"", ""CrtdDt"") SELECT (SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrHist & """), """ & StrKey & """, ""FromTime"", ""ToTime"", $2, $3 FROM """ & StrDtl & """" & StrWhere, dr(StrKey), StrUsr, StrDt)
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrDtl & """" & StrWhere, dr(StrKey))
                FnInsWindows(StrUnqId, dr(StrKey), ds)
                StrSet = If(StrMode = "A", """Approve"" = 'Y', ""SendToEdit"" = 'N', ""LstApprvdBy"" = $2, ""LstApprvdDt"" = $3", """LstModBy"" = $2, ""LstModDt"" = $3") & String.Concat(StrHdrCols.Select(Function(StrCol, IntI) ", """ & StrCol & """ = $" & (IntI + 4)))
            End If
            Dim ObjValues As New List(Of Object) From {dr(StrKey), StrUsr, StrDt}
            If StrSet.Contains("$4") Then ObjValues.AddRange(StrHdrCols.Select(Function(StrCol) FnCol(dr, StrCol)))
            objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET " & StrSet & StrWhere, ObjValues.ToArray)
            Return {"-1", ""}
        End Function

        ''' <summary>The time windows of a record (table SAM_tScrTimeRstrctDtl), or "" when the record is not there.</summary>
        Public Function FuncSAM_sSelSTRest(ByVal StrUnqId As String, ByVal StrKeyVal As String) As String
            Return FnWindows(StrUnqId, StrKeyVal, "")
        End Function

        ''' <summary>As FuncSAM_sSelSTRest, for an approved record only.</summary>
        Public Function FuncSAM_sSelSTRest_VW(ByVal StrUnqId As String, ByVal StrKeyVal As String) As String
            Return FnWindows(StrUnqId, StrKeyVal, " AND h.""Approve"" = 'Y'")
        End Function

        ''' <summary>The time windows kept in the history under the HistPKID given, or "" when there are none.</summary>
        Public Function FuncSAM_sSelSTRest_H(ByVal StrUnqId As String, ByVal StrPKID As String) As String
            Return FnRtnDtl(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""FromTime"", ""ToTime"" FROM """ & StrHist & """ WHERE ""HistPKID""::text = $1 ORDER BY ""FromTime""", StrPKID))
        End Function

        ''' <summary>"-1" and the record's SendToEdit, LstModBy and LstModDt, or "0" when it is not there.</summary>
        Public Function FnFetchRecStatus(ByVal StrUnqId As String, ByVal StrKeyVal As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrHdr & """ WHERE """ & StrKey & """ = $1", StrKeyVal)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" and the description of the record's key (the menu's name), or "0".</summary>
        Public Function FnGetDescFld(ByVal StrUnqId As String, ByVal StrKeyVal As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, StrDescSql, StrKeyVal)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The header row of a record as a DataSet (table "Table"), empty when it is not there.</summary>
        Public Function FnSelHdr(ByVal StrUnqId As String, ByVal StrKeyVal As String) As DataSet
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrHdr & """ WHERE """ & StrKey & """ = $1", StrKeyVal)
        End Function

        Private Function FnWindows(ByVal StrUnqId As String, ByVal StrKeyVal As String, ByVal StrCond As String) As String
            If FnSelHdr(StrUnqId, StrKeyVal).Tables(0).Rows.Count = 0 Then Return ""
            Return FnRtnDtl(objtxn.FuncExecuteDS(StrUnqId, "SELECT d.""FromTime"", d.""ToTime"" FROM """ & StrDtl & """ d JOIN """ & StrHdr & """ h ON h.""" & StrKey & """ = d.""" & StrKey & """ WHERE d.""" & StrKey & """ = $1" & StrCond & " ORDER BY d.""FromTime""", StrKeyVal))
        End Function

        Private Function FnRtnDtl(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.DataSetName = "GRID"
            ds.Tables(0).TableName = StrDtl
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>Stores the windows of the screen's grid (Address_GrdXml of its second table).</summary>
        Private Sub FnInsWindows(ByVal StrUnqId As String, ByVal ObjKey As Object, ByVal ds As DataSet)
            For Each drWin As DataRow In FnGridRows(ds)
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrDtl & """ (""" & StrKey & """, ""FromTime"", ""ToTime"") VALUES ($1, $2, $3)", ObjKey, drWin("FromTime"), drWin("ToTime"))
            Next
        End Sub

        ''' <summary>The rows of the screen's grid; none when the grid is empty.</summary>
        Public Function FnGridRows(ByVal ds As DataSet) As DataRow()
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(FnCol(ds.Tables(1).Rows(0), "Address_GrdXml"))
            If dsGrid.Tables.Count = 0 Then Return {}
            Return dsGrid.Tables(0).Select
        End Function

        Private Function FnCol(ByVal dr As DataRow, ByVal StrCol As String) As String
            If Not dr.Table.Columns.Contains(StrCol) OrElse IsDBNull(dr(StrCol)) Then Return ""
            Return CStr(dr(StrCol))
        End Function
    End Class
End Namespace
