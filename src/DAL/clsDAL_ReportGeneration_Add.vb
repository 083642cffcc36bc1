Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the report definition screen: a report (FRW_tSchldRpts, keyed by
    ''' RoutineRptCode and RptCode, with the record status) and its parameters
    ''' (FRW_tSchldRptsParams, one row a parameter); their history in FRW_tSchldRpts_H and
    ''' FRW_tSchldRptsParams_H, one version a HistPKID. The screen sends the parameters as the grid
    ''' XML in TBLCONTROL.RPTGRD_GrdXml (ParamName, ParamVal, ParamTblName) and gets the stored
    ''' report back as a DataSet of the two tables.
    ''' </summary>
    Public Class clsDAL_ReportGeneration_Add
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrHdr As String = "FRW_tSchldRpts"
        Private Const StrPrm As String = "FRW_tSchldRptsParams"
        Private Const StrKey As String = " WHERE ""RoutineRptCode"" = $1 AND ""RptCode"" = $2"
        Private Const StrHdrCols As String = """RoutineRptCode"", ""RptCode"", ""RptName"", ""Frequency"", ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"""
        Private Const StrPrmCols As String = """RoutineRptCode"", ""RptCode"", ""SrlNo"", ""ParamName"", ""ParamVal"", ""ParamTblName"""

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the report of row 0 of the first table with the grid's parameters, awaiting
        ''' approval: "-1", or "0" when the report exists.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(0).Rows(0)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrHdr & """ (""RoutineRptCode"", ""RptCode"", ""RptName"", ""Frequency"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"") VALUES ($1, $2, $3, $4, $5, $6, $5, $6) ON CONFLICT DO NOTHING",
                                                            dr("RoutineRptCode"), dr("RptCode"), FnCell(dr, "RptName"), FnCell(dr, "Frequency"), StrUsrId, StrDt)
            If IntRows = 0 Then Return {"0", ""}
            FnInsParams(StrUnqId, objTDll.FnXMLToDS(StrXml))
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored report's side of a save. With StrPending "Y" it is only marked as changed and
        ''' awaiting approval; "R" drops the pending change (a report never approved becomes
        ''' rejected); otherwise ("A", or "MC" on a menu without approval) the XML's report and
        ''' parameters replace the stored ones as approved, the old ones going to the history first
        ''' when StrIsHistory is "Y". "-1" when the report was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrPending As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim IntRows As Integer
            If StrPending = "Y" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $3, ""LstModDt"" = $4" & StrKey, dr("RoutineRptCode"), dr("RptCode"), StrUsrId, StrDt)
            ElseIf StrMode = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $3, ""LstModDt"" = $4" & StrKey, dr("RoutineRptCode"), dr("RptCode"), StrUsrId, StrDt)
            Else
                If StrIsHistory = "Y" Then
                    Dim ObjHist As Object = objtxn.FuncExecuteDS(StrUnqId, "SELECT coalesce(max(""HistPKID""), 0) + 1 FROM """ & StrHdr & "_H""").Tables(0).Rows(0)(0)
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrHdr & "_H"" SELECT $3, * FROM """ & StrHdr & """" & StrKey, dr("RoutineRptCode"), dr("RptCode"), ObjHist)
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrPrm & "_H"" SELECT $3, * FROM """ & StrPrm & """" & StrKey, dr("RoutineRptCode"), dr("RptCode"), ObjHist)
                End If
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrHdr & """ SET ""RptName"" = $3, ""Frequency"" = $4, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $5, ""LstApprvdDt"" = $6" & StrKey,
                                                     dr("RoutineRptCode"), dr("RptCode"), FnCell(dr, "RptName"), FnCell(dr, "Frequency"), StrUsrId, StrDt)
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrPrm & """" & StrKey, dr("RoutineRptCode"), dr("RptCode"))
                FnInsParams(StrUnqId, ds)
            End If
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the report with its parameters (tables FRW_tSchldRpts and FRW_tSchldRptsParams), "1" when there is none.</summary>
        Public Function FnSelect(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Return FnRpt(StrUnqId, StrRoutineRptCode, StrRptCode, "")
        End Function

        ''' <summary>As FnSelect for an approved report; "1" when there is none.</summary>
        Public Function FnViewSelect(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnRpt(StrUnqId, StrRoutineRptCode, StrRptCode, " AND ""Approve"" = 'Y'")
        End Function

        ''' <summary>As FnSelect, the report's latest history version; "1" when it has none.</summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Dim StrLast As String = " AND ""HistPKID"" = (SELECT max(""HistPKID"") FROM """ & StrHdr & "_H""" & StrKey & ")"
            Return FnRtnRpt(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrHdrCols & " FROM """ & StrHdr & "_H""" & StrKey & StrLast, StrRoutineRptCode, StrRptCode).Tables(0),
                            objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrPrmCols & " FROM """ & StrPrm & "_H""" & StrKey & StrLast & " ORDER BY ""SrlNo""", StrRoutineRptCode, StrRptCode).Tables(0))
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the report, "0" when there is none.</summary>
        Public Function FuncGetRptStatus(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrHdr & """" & StrKey, StrRoutineRptCode, StrRptCode)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "-1" and the report's status (SendToEdit, LstModBy, LstModDt) with its first parameter
        ''' (ParamName, ParamVal, ParamTblName); "0" and the message block with V002 when there is no
        ''' such report.
        ''' </summary>
        Public Function FuncGetRptCodeStatus(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, Optional ByVal StrErrMsg As String = "", Optional ByVal StrLang As String = "en-US") As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT h.""SendtoEdit"" AS ""SendToEdit"", h.""LstModBy"", h.""LstModDt"", p.""ParamName"", p.""ParamVal"", p.""ParamTblName"" FROM """ & StrHdr & """ h LEFT JOIN LATERAL (SELECT * FROM """ & StrPrm & """ q WHERE q.""RoutineRptCode"" = h.""RoutineRptCode"" AND q.""RptCode"" = h.""RptCode"" ORDER BY q.""SrlNo"" LIMIT 1) p ON true WHERE h.""RoutineRptCode"" = $1 AND h.""RptCode"" = $2", StrRoutineRptCode, StrRptCode)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "Report code " & StrRptCode, "", ""), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrPrm & """" & StrKey, StrRoutineRptCode, StrRptCode)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrHdr & """" & StrKey, StrRoutineRptCode, StrRptCode)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Private Function FnRpt(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrWhere As String) As String()
            Return FnRtnRpt(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrHdrCols & " FROM """ & StrHdr & """" & StrKey & StrWhere, StrRoutineRptCode, StrRptCode).Tables(0),
                            objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrPrmCols & " FROM """ & StrPrm & """" & StrKey & " ORDER BY ""SrlNo""", StrRoutineRptCode, StrRptCode).Tables(0))
        End Function

        ''' <summary>"-1" and the report and its parameters as one DataSet, "1" when there is no report row.</summary>
        Private Function FnRtnRpt(ByVal dtHdr As DataTable, ByVal dtPrm As DataTable) As String()
            If dtHdr.Rows.Count = 0 Then Return {"1", ""}
            Dim ds As New DataSet
            For Each dt As DataTable In {dtHdr, dtPrm}
                Dim dtCopy As DataTable = dt.Copy
                dtCopy.TableName = If(dt Is dtHdr, StrHdr, StrPrm)
                ds.Tables.Add(dtCopy)
            Next
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The grid's parameters (TBLCONTROL.RPTGRD_GrdXml), numbered in the grid's order, for the report of row 0 of the first table.</summary>
        Private Sub FnInsParams(ByVal StrUnqId As String, ByVal ds As DataSet)
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("RPTGRD_GrdXml") & "")
            If dsGrid.Tables.Count = 0 Then Exit Sub
            Dim IntSrlNo As Integer = 0
            For Each drPrm As DataRow In dsGrid.Tables(0).Rows
                IntSrlNo += 1
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrPrm & """ (" & StrPrmCols & ") VALUES ($1, $2, $3, $4, $5, $6)",
                                           ds.Tables(0).Rows(0)("RoutineRptCode"), ds.Tables(0).Rows(0)("RptCode"), IntSrlNo, FnCell(drPrm, "ParamName"), FnCell(drPrm, "ParamVal"), FnCell(drPrm, "ParamTblName"))
            Next
        End Sub

        Private Function FnCell(ByVal dr As DataRow, ByVal StrCol As String) As Object
            Return If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)
        End Function
    End Class
End Namespace
