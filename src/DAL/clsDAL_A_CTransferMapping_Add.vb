Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the account-transfer mapping screen: the transfers of a business operation
    ''' (SAM_tBusnsAcctTrfmapng, one row a transfer from a debit to a credit GL head, keyed by
    ''' OprtnID; its history SAM_tBusnsAcctTrfmapng_H, one version a HistPKID). The screen sends
    ''' the transfers as the grid XML in TBLCONTROL.OPGRD_GrdXml and gets them back there.
    ''' The product link, business rule link, sequence, business rule, report definition and
    ''' approval level screens keep their records the same way (the status on the record's rows,
    ''' a pending change marked, a rejection, the history under one HistPKID): they inherit this
    ''' class, name their tables and columns and replace the steps that differ.
    ''' </summary>
    Public Class clsDAL_A_CTransferMapping_Add
        Protected objtxn As New DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrStatCols As String = """Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""

        ''' <summary>The record's table (its history: the same name ending in _H), whose rows carry the record status.</summary>
        Protected Overridable ReadOnly Property StrTbl As String = "SAM_tBusnsAcctTrfmapng"
        ''' <summary>The key columns of a record, read from row 0 of the table StrTbl of the screen XML.</summary>
        Protected Overridable ReadOnly Property StrKeyCols As String() = {"OprtnID"}
        ''' <summary>The columns of a row after the key (and SrlNo where BlnSrlNo), taken from a grid row or the record's row.</summary>
        Protected Overridable ReadOnly Property StrRowCols As String() = {"DrGLHeadId", "CrGLHeadId", "Narration"}
        ''' <summary>Whether the rows are numbered in the grid's order in a SrlNo column after the key.</summary>
        Protected Overridable ReadOnly Property BlnSrlNo As Boolean = True
        ''' <summary>The order of a record's rows.</summary>
        Protected Overridable ReadOnly Property StrOrder As String = """SrlNo"""
        ''' <summary>The column of TBLCONTROL that holds the screen's grid XML.</summary>
        Protected Overridable ReadOnly Property StrGrid As String = "OPGRD_GrdXml"
        ''' <summary>The detail table of a record with a header row ("" for none): its rows go to the history and are deleted with the record.</summary>
        Protected Overridable ReadOnly Property StrSubTbl As String = ""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>Every column of StrTbl: the key, SrlNo where numbered, the row's columns and the record status.</summary>
        Protected ReadOnly Property StrCols As String
            Get
                Return """" & String.Join(""", """, StrKeyCols.Concat(If(BlnSrlNo, {"SrlNo"}, New String() {})).Concat(StrRowCols)) & """, " & StrStatCols
            End Get
        End Property

        ''' <summary>The condition on the key columns, their values being $1, $2 ...</summary>
        Protected ReadOnly Property StrKey As String
            Get
                Return " WHERE " & String.Join(" AND ", StrKeyCols.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 1)))
            End Get
        End Property

        ''' <summary>
        ''' Inserts the grid's transfers of the operation of row 0 of the first table as a new record
        ''' awaiting approval: "-1", or "0" when the operation already has a mapping.
        ''' </summary>
        Public Overridable Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim ObjKeys() As Object = FnKeyVals(ds)
            If FnSelectRows(StrUnqId, ObjKeys, "").Rows.Count > 0 Then Return {"0", ""}
            FnInsRows(StrUnqId, ds, ObjKeys, "N", StrUsrId, StrDt, StrUsrId, StrDt)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored record's side of a save. With StrPending "Y" the record is only marked as
        ''' changed and awaiting approval; StrMode "R" drops the pending change (a record never
        ''' approved becomes rejected); otherwise ("A", or "MC" on a menu without approval) the XML's
        ''' record is stored as approved (FnPutApproved), the old one going to the history first
        ''' when StrIsHistory is "Y". "-1" when the record was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim ObjKeys() As Object = FnKeyVals(ds)
            Dim dtOld As DataTable = FnSelectRows(StrUnqId, ObjKeys, "")
            If dtOld.Rows.Count = 0 Then Return {"0", ""}
            If StrPending = "Y" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y'" & FnModBy(ObjKeys), FnArgs(ObjKeys, StrUsrId, StrDt))
            ElseIf StrMode = "R" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & FnModBy(ObjKeys), FnArgs(ObjKeys, StrUsrId, StrDt))
            Else
                If StrIsHistory = "Y" Then FnToHistory(StrUnqId, ObjKeys)
                FnPutApproved(StrUnqId, ds, ObjKeys, dtOld.Rows(0), StrUsrId, StrDt)
            End If
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the operation's transfers as grid XML (none: an empty grid).</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Return FnSelectGrid(StrUnqId, {StrOprtnId})
        End Function

        ''' <summary>As FnSelect for an approved record; else "0" and the message block with P019.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnViewGrid(StrUnqId, {StrOprtnId}, StrErrMsg, StrLang)
        End Function

        ''' <summary>"-1" and the transfers of the history version StrHistPKID as grid XML, "0" when there is none.</summary>
        Public Overridable Function FnSelect_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As String()
            Dim dt As DataTable = FnHistRows(StrUnqId, """HistPKID""::text = $1", StrHistPKID)
            Return {If(dt.Rows.Count > 0, "-1", "0"), FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Return FnStatus(StrUnqId, {StrOprtnId})
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Return FnDeleteRec(StrUnqId, {StrOprtnId})
        End Function

        ''' <summary>"-1" and the GL head's HeadName and CyId; "0" and the message block with V002 when it is unknown.</summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrGLHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HeadName"", ""CyId"" FROM ""SAM_tGLHeadMst"" WHERE ""GLHeadId"" = $1", StrGLHeadId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "GL head " & StrGLHeadId, "", ""), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The rows of the grid XML that the screen's TBLCONTROL column StrGrid holds (none: an empty table).</summary>
        Friend Function FnGridRows(ByVal ds As DataSet) As DataTable
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)(StrGrid) & "")
            Return If(dsGrid.Tables.Count > 0, dsGrid.Tables(0), New DataTable)
        End Function

        ''' <summary>The key values of the record of the screen XML: row 0 of its table StrTbl.</summary>
        Protected Function FnKeyVals(ByVal ds As DataSet) As Object()
            Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
            Return StrKeyCols.Select(Function(StrCol) dr(StrCol)).ToArray
        End Function

        ''' <summary>The key values followed by the values given, as the parameters of one statement.</summary>
        Protected Function FnArgs(ByVal ObjKeys() As Object, ByVal ParamArray ObjMore() As Object) As Object()
            Return ObjKeys.Concat(ObjMore).ToArray
        End Function

        ''' <summary>The SET of the modifier and date (the parameters after the key) and the key's condition.</summary>
        Private Function FnModBy(ByVal ObjKeys() As Object) As String
            Return ", ""LstModBy"" = $" & (ObjKeys.Length + 1) & ", ""LstModDt"" = $" & (ObjKeys.Length + 2) & StrKey
        End Function

        ''' <summary>The approving side of FnUpdate: the XML's rows replace the stored ones as approved, keeping who created the record.</summary>
        Protected Overridable Sub FnPutApproved(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal drOld As DataRow, ByVal StrUsrId As String, ByVal StrDt As String)
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, ObjKeys)
            FnInsRows(StrUnqId, ds, ObjKeys, "Y", drOld("CrtdBy") & "", drOld("CrtdDt") & "", StrUsrId, StrDt)
        End Sub

        ''' <summary>
        ''' Copies the record's rows (and its detail rows) to the history as one new version,
        ''' numbered after the highest HistPKID of StrTbl's history.
        ''' </summary>
        Protected Sub FnToHistory(ByVal StrUnqId As String, ByVal ObjKeys() As Object)
            Dim ObjHist As Object = objtxn.FuncExecuteDS(StrUnqId, "SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrTbl & "_H""").Tables(0).Rows(0)(0)
            For Each StrT As String In {StrTbl, StrSubTbl}.Where(Function(StrName) StrName <> "")
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrT & "_H"" SELECT $" & (ObjKeys.Length + 1) & ", * FROM """ & StrT & """" & StrKey, FnArgs(ObjKeys, ObjHist))
            Next
        End Sub

        ''' <summary>One row a grid row of the record, numbered in the grid's order where BlnSrlNo, all with the status given; SendtoEdit is "Y" while not approved.</summary>
        Protected Overridable Sub FnInsRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal StrApprove As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim IntVals As Integer = ObjKeys.Length + If(BlnSrlNo, 1, 0) + StrRowCols.Length
            Dim StrA As String = "$" & (IntVals + 1)
            Dim StrBy As String = "$" & (IntVals + 4)
            Dim StrOn As String = "$" & (IntVals + 5)
            Dim StrSql As String = "INSERT INTO """ & StrTbl & """ (" & StrCols & ") VALUES (" & String.Join(", ", Enumerable.Range(1, IntVals + 1).Select(Function(IntI) "$" & IntI)) &
                                   ", 'N', CASE WHEN " & StrA & " = 'Y' THEN 'N' ELSE 'Y' END, $" & (IntVals + 2) & ", $" & (IntVals + 3) & ", " & StrBy & ", " & StrOn &
                                   ", CASE WHEN " & StrA & " = 'Y' THEN " & StrBy & " END, CASE WHEN " & StrA & " = 'Y' THEN " & StrOn & " END)"
            Dim IntSrlNo As Integer = 0
            For Each dr As DataRow In FnGridRows(ds).Rows
                IntSrlNo += 1
                Dim ObjVals As IEnumerable(Of Object) = If(BlnSrlNo, ObjKeys.Append(IntSrlNo), ObjKeys)
                objtxn.FuncExecuteNonQuery(StrUnqId, StrSql, ObjVals.Concat(StrRowCols.Select(Function(StrCol) FnCell(dr, StrCol))).Concat({StrApprove, StrCrtdBy, StrCrtdDt, StrUsrId, StrDt}).ToArray)
            Next
        End Sub

        ''' <summary>Inserts the record's header row of the screen XML with its creator, awaiting approval; the number of rows (0: the key is taken).</summary>
        Protected Function FnInsHdr(ByVal StrUnqId As String, ByVal dr As DataRow, ByVal StrUsrId As String, ByVal StrDt As String) As Integer
            Dim IntVals As Integer = StrKeyCols.Length + StrRowCols.Length
            Dim StrBy As String = ", $" & (IntVals + 1) & ", $" & (IntVals + 2)
            Return objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, StrKeyCols.Concat(StrRowCols)) & """, ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"") VALUES (" &
                                              String.Join(", ", Enumerable.Range(1, IntVals).Select(Function(IntI) "$" & IntI)) & StrBy & StrBy & ") ON CONFLICT DO NOTHING",
                                              StrKeyCols.Concat(StrRowCols).Select(Function(StrCol) FnCell(dr, StrCol)).Concat({StrUsrId, StrDt}).ToArray)
        End Function

        ''' <summary>Stores the header row of the screen XML as approved and deletes the record's detail rows, which the caller then inserts anew.</summary>
        Protected Sub FnApproveHdr(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
            Dim IntN As Integer = ObjKeys.Length + StrRowCols.Length
            objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET " & String.Join(", ", StrRowCols.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (ObjKeys.Length + IntI + 1))) &
                                       ", ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $" & (IntN + 1) & ", ""LstApprvdDt"" = $" & (IntN + 2) & StrKey,
                                       ObjKeys.Concat(StrRowCols.Select(Function(StrCol) FnCell(dr, StrCol))).Concat({StrUsrId, StrDt}).ToArray)
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrSubTbl & """" & StrKey, ObjKeys)
        End Sub

        ''' <summary>"-1" and the record's rows as grid XML (none: an empty grid).</summary>
        Protected Function FnSelectGrid(ByVal StrUnqId As String, ByVal ObjKeys() As Object) As String()
            Return {"-1", FnGridXml(FnSelectRows(StrUnqId, ObjKeys, ""))}
        End Function

        ''' <summary>As FnSelectGrid for an approved record; else "0" and the message block with P019.</summary>
        Protected Function FnViewGrid(ByVal StrUnqId As String, ByVal ObjKeys() As Object, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim dt As DataTable = FnSelectRows(StrUnqId, ObjKeys, " AND ""Approve"" = 'Y'")
            If dt.Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Validation", objTDll.FNReadResource("P019", StrLang, "MSG"), "")}
            Return {"-1", FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and the header row with its detail rows (StrSubCols of StrSubTbl in StrSubOrder) as one DataSet, "1" when there is no header row.</summary>
        Protected Function FnSelectHdr(ByVal StrUnqId As String, ByVal ObjKeys() As Object, ByVal StrWhere As String, ByVal StrSubCols As String, ByVal StrSubOrder As String) As String()
            Return FnRtnHdr(FnSelectRows(StrUnqId, ObjKeys, StrWhere),
                            objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrSubCols & " FROM """ & StrSubTbl & """" & StrKey & " ORDER BY " & StrSubOrder, ObjKeys).Tables(0))
        End Function

        ''' <summary>As FnSelectHdr, the record's latest history version; "1" when it has none.</summary>
        Protected Function FnSelectHdr_H(ByVal StrUnqId As String, ByVal ObjKeys() As Object, ByVal StrSubCols As String, ByVal StrSubOrder As String) As String()
            Dim StrLast As String = StrKey & " AND ""HistPKID"" = (SELECT max(""HistPKID"") FROM """ & StrTbl & "_H""" & StrKey & ")"
            Return FnRtnHdr(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & " FROM """ & StrTbl & "_H""" & StrLast, ObjKeys).Tables(0),
                            objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrSubCols & " FROM """ & StrSubTbl & "_H""" & StrLast & " ORDER BY " & StrSubOrder, ObjKeys).Tables(0))
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the record, "0" when there is none.</summary>
        Protected Function FnStatus(ByVal StrUnqId As String, ByVal ObjKeys() As Object) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """" & StrKey & " LIMIT 1", ObjKeys)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>Deletes the record's detail rows and its rows: "-1", or "0" when it had none.</summary>
        Protected Function FnDeleteRec(ByVal StrUnqId As String, ByVal ObjKeys() As Object) As String()
            If StrSubTbl <> "" Then objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrSubTbl & """" & StrKey, ObjKeys)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, ObjKeys)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The record's rows (StrWhere narrows them) in their order.</summary>
        Protected Function FnSelectRows(ByVal StrUnqId As String, ByVal ObjKeys() As Object, ByVal StrWhere As String) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & " FROM """ & StrTbl & """" & StrKey & StrWhere & " ORDER BY " & StrOrder, ObjKeys).Tables(0)
        End Function

        ''' <summary>The history rows that StrWhere (on the parameters given) picks, by version and in the rows' order.</summary>
        Protected Function FnHistRows(ByVal StrUnqId As String, ByVal StrWhere As String, ByVal ParamArray ObjValues() As Object) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & " FROM """ & StrTbl & "_H"" WHERE " & StrWhere & " ORDER BY ""HistPKID"", " & StrOrder, ObjValues).Tables(0)
        End Function

        Protected Function FnCell(ByVal dr As DataRow, ByVal StrCol As String) As Object
            Return If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)
        End Function

        Protected Function FnGridXml(ByVal dt As DataTable) As String
            Dim ds As New DataSet("GRID")
            Dim dtGrid As DataTable = dt.Copy
            dtGrid.TableName = StrTbl
            ds.Tables.Add(dtGrid)
            Return objTDll.FnXMLInAttrFrmt(ds)
        End Function

        ''' <summary>"-1" and the header and detail rows as one DataSet (tables StrTbl and StrSubTbl), "1" when there is no header row.</summary>
        Private Function FnRtnHdr(ByVal dtHdr As DataTable, ByVal dtSub As DataTable) As String()
            If dtHdr.Rows.Count = 0 Then Return {"1", ""}
            Dim ds As New DataSet
            For Each dt As DataTable In {dtHdr, dtSub}
                Dim dtCopy As DataTable = dt.Copy
                dtCopy.TableName = If(dt Is dtHdr, StrTbl, StrSubTbl)
                ds.Tables.Add(dtCopy)
            Next
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
