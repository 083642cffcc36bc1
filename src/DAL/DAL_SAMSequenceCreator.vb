Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the sequence creator: the sequences of a purpose, one a branch, in the
    ''' framework's SAM_tSeqInitial (so DAComCon_SeqCreator hands them out), with their history in
    ''' SAM_tSeqInitial_H (one version a HistPKID). The screen sends the sequences as the grid XML
    ''' in TBLCONTROL.GRDItems_GrdXml (BrId, Prefix, Suffix, StartVal, IncrBy) and gets them back there.
    ''' </summary>
    Public Class DAL_SAMSequenceCreator
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private Const StrTbl As String = "SAM_tSeqInitial"
        Private Const StrCols As String = """Purpose"", ""BrId"", ""Prefix"", ""Suffix"", ""StartVal"", ""IncrBy"", ""CurrVal"", ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Creates the grid's sequences of the purpose of row 0 of SAM_tSeqInitial, awaiting
        ''' approval: "-1", or "0" when the purpose already has sequences.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrPurpose As String = ds.Tables(StrTbl).Rows(0)("Purpose")
            If FnSelectRows(StrUnqId, StrPurpose, "").Rows.Count > 0 Then Return {"0", ""}
            FnPutRows(StrUnqId, ds, StrPurpose, "N", StrUsrId, StrDt)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored record's side of a save. With StrPending "Y" the purpose is only marked as
        ''' changed and awaiting approval; "R" drops the pending change (sequences never approved
        ''' become rejected); otherwise ("A", or "MC" on a menu without approval) the grid's
        ''' sequences become the purpose's approved ones, the old ones going to the history first
        ''' when StrIsHistory is "Y". A sequence kept keeps its current value. "-1" when the
        ''' purpose had sequences, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim StrPurpose As String = ds.Tables(StrTbl).Rows(0)("Purpose")
            If FnSelectRows(StrUnqId, StrPurpose, "").Rows.Count = 0 Then Return {"0", ""}
            If StrPending = "Y" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""Purpose"" = $1", StrPurpose, StrUsrId, StrDt)
            ElseIf StrMode = "R" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""Purpose"" = $1", StrPurpose, StrUsrId, StrDt)
            Else
                If StrIsHistory = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT (SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrTbl & "_H""), * FROM """ & StrTbl & """ WHERE ""Purpose"" = $1", StrPurpose)
                End If
                Dim StrBrIds As String = String.Join(",", FnGridRows(ds).Rows.Cast(Of DataRow).Select(Function(dr) dr("BrId") & ""))
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""Purpose"" = $1 AND NOT ""BrId"" = ANY (string_to_array($2, ','))", StrPurpose, StrBrIds)
                FnPutRows(StrUnqId, ds, StrPurpose, "Y", StrUsrId, StrDt)
            End If
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the purpose's sequences as grid XML (none: an empty grid).</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrPurpose As String) As String()
            Return {"-1", FnGridXml(FnSelectRows(StrUnqId, StrPurpose, ""))}
        End Function

        ''' <summary>As FnSelect for approved sequences; else "0" and the message block with P019.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim dt As DataTable = FnSelectRows(StrUnqId, StrPurpose, " AND ""Approve"" = 'Y'")
            If dt.Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Validation", objTDll.FNReadResource("P019", StrLang, "MSG"), "")}
            Return {"-1", FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and every history version of the purpose's sequences as grid XML, "0" when there is none.</summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrPurpose As String) As String()
            Dim dt As DataTable = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & " FROM """ & StrTbl & "_H"" WHERE ""Purpose"" = $1 ORDER BY ""HistPKID"", ""BrId""", StrPurpose).Tables(0)
            Return {If(dt.Rows.Count > 0, "-1", "0"), FnGridXml(dt)}
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the purpose, "0" when it has no sequences.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrPurpose As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """ WHERE ""Purpose"" = $1 LIMIT 1", StrPurpose)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrPurpose As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""Purpose"" = $1", StrPurpose)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Private Function FnGridRows(ByVal ds As DataSet) As DataTable
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GRDItems_GrdXml") & "")
            Return If(dsGrid.Tables.Count > 0, dsGrid.Tables(0), New DataTable)
        End Function

        Private Function FnSelectRows(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrWhere As String) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & " FROM """ & StrTbl & """ WHERE ""Purpose"" = $1" & StrWhere & " ORDER BY ""BrId""", StrPurpose).Tables(0)
        End Function

        ''' <summary>
        ''' Creates the grid's new sequences through DAComCon_SeqCreator and changes the prefix,
        ''' suffix, step and first value of those already there; then gives all the purpose's
        ''' sequences the status given (SendtoEdit "Y" while not approved).
        ''' </summary>
        Private Sub FnPutRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal StrPurpose As String, ByVal StrApprove As String, ByVal StrUsrId As String, ByVal StrDt As String)
            For Each dr As DataRow In FnGridRows(ds).Rows
                Dim StrBrId As String = FnCell(dr, "BrId", "")
                Dim IntStart As Long = CLng(FnCell(dr, "StartVal", "1"))
                Dim IntIncr As Long = CLng(FnCell(dr, "IncrBy", "1"))
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Prefix"" = $3, ""Suffix"" = $4, ""StartVal"" = $5, ""IncrBy"" = $6 WHERE ""Purpose"" = $1 AND ""BrId"" = $2", StrPurpose, StrBrId, FnCell(dr, "Prefix", ""), FnCell(dr, "Suffix", ""), IntStart, IntIncr)
                If IntRows = 0 Then
                    objSeq.InitializeSeqProperties(StrUnqId, StrPurpose, IntStart, IntIncr, FnCell(dr, "Prefix", ""), FnCell(dr, "Suffix", ""), "", StrBrId, "", "", "", 0)
                    objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""StartVal"" = $3 WHERE ""Purpose"" = $1 AND ""BrId"" = $2", StrPurpose, StrBrId, IntStart)
                End If
            Next
            objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Approve"" = $2, ""Reject"" = 'N', ""SendtoEdit"" = CASE WHEN $2 = 'Y' THEN 'N' ELSE 'Y' END, ""CrtdBy"" = coalesce(""CrtdBy"", $3), ""CrtdDt"" = coalesce(""CrtdDt"", $4), ""LstModBy"" = $3, ""LstModDt"" = $4, ""LstApprvdBy"" = CASE WHEN $2 = 'Y' THEN $3 END, ""LstApprvdDt"" = CASE WHEN $2 = 'Y' THEN $4 END WHERE ""Purpose"" = $1",
                                       StrPurpose, StrApprove, StrUsrId, StrDt)
        End Sub

        Private Function FnCell(ByVal dr As DataRow, ByVal StrCol As String, ByVal StrDefault As String) As String
            If Not dr.Table.Columns.Contains(StrCol) OrElse dr(StrCol) & "" = "" Then Return StrDefault
            Return dr(StrCol)
        End Function

        Private Function FnGridXml(ByVal dt As DataTable) As String
            Dim ds As New DataSet("GRID")
            Dim dtGrid As DataTable = dt.Copy
            dtGrid.TableName = StrTbl
            ds.Tables.Add(dtGrid)
            Return objTDll.FnXMLInAttrFrmt(ds)
        End Function
    End Class
End Namespace
