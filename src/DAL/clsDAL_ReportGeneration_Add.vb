Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the report definition screen: a report (FRW_tSchldRpts, keyed by
    ''' RoutineRptCode and RptCode, with the record status) and its parameters
    ''' (FRW_tSchldRptsParams, one row a parameter); their history in FRW_tSchldRpts_H and
    ''' FRW_tSchldRptsParams_H, one version a HistPKID. The screen sends the parameters as the grid
    ''' XML in TBLCONTROL.RPTGRD_GrdXml (ParamName, ParamVal, ParamTblName) and gets the stored
    ''' report back as a DataSet of the two tables. The report is kept as
    ''' clsDAL_A_CTransferMapping_Add keeps a record, the status on its header row.
    ''' </summary>
    Public Class clsDAL_ReportGeneration_Add
        Inherits clsDAL_A_CTransferMapping_Add

        Private Const StrPrmCols As String = """RoutineRptCode"", ""RptCode"", ""SrlNo"", ""ParamName"", ""ParamVal"", ""ParamTblName"""
        Protected Overrides ReadOnly Property StrTbl As String = "FRW_tSchldRpts"
        Protected Overrides ReadOnly Property StrKeyCols As String() = {"RoutineRptCode", "RptCode"}
        Protected Overrides ReadOnly Property StrRowCols As String() = {"RptName", "Frequency"}
        Protected Overrides ReadOnly Property BlnSrlNo As Boolean = False
        Protected Overrides ReadOnly Property StrOrder As String = """RptCode"""
        Protected Overrides ReadOnly Property StrGrid As String = "RPTGRD_GrdXml"
        Protected Overrides ReadOnly Property StrSubTbl As String = "FRW_tSchldRptsParams"

        ''' <summary>
        ''' Inserts the report of row 0 of the first table with the grid's parameters, awaiting
        ''' approval: "-1", or "0" when the report exists.
        ''' </summary>
        Public Overrides Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrStatus As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            If FnInsHdr(StrUnqId, ds.Tables(StrTbl).Rows(0), StrUsrId, StrDt) = 0 Then Return {"0", ""}
            FnInsParams(StrUnqId, ds)
            Return {"-1", ""}
        End Function

        ''' <summary>"-1" and the report with its parameters (tables FRW_tSchldRpts and FRW_tSchldRptsParams), "1" when there is none.</summary>
        Public Shadows Function FnSelect(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Return FnSelectHdr(StrUnqId, {StrRoutineRptCode, StrRptCode}, "", StrPrmCols, """SrlNo""")
        End Function

        ''' <summary>As FnSelect for an approved report; "1" when there is none.</summary>
        Public Shadows Function FnViewSelect(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnSelectHdr(StrUnqId, {StrRoutineRptCode, StrRptCode}, " AND ""Approve"" = 'Y'", StrPrmCols, """SrlNo""")
        End Function

        ''' <summary>As FnSelect, the report's latest history version; "1" when it has none.</summary>
        Public Shadows Function FnSelect_H(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Return FnSelectHdr_H(StrUnqId, {StrRoutineRptCode, StrRptCode}, StrPrmCols, """SrlNo""")
        End Function

        ''' <summary>"-1" and SendToEdit, LstModBy and LstModDt of the report, "0" when there is none.</summary>
        Public Function FuncGetRptStatus(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Return FnStatus(StrUnqId, {StrRoutineRptCode, StrRptCode})
        End Function

        ''' <summary>
        ''' "-1" and the report's status (SendToEdit, LstModBy, LstModDt) with its first parameter
        ''' (ParamName, ParamVal, ParamTblName); "0" and the message block with V002 when there is no
        ''' such report.
        ''' </summary>
        Public Function FuncGetRptCodeStatus(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, Optional ByVal StrErrMsg As String = "", Optional ByVal StrLang As String = "en-US") As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT h.""SendtoEdit"" AS ""SendToEdit"", h.""LstModBy"", h.""LstModDt"", p.""ParamName"", p.""ParamVal"", p.""ParamTblName"" FROM """ & StrTbl & """ h LEFT JOIN LATERAL (SELECT * FROM """ & StrSubTbl & """ q WHERE q.""RoutineRptCode"" = h.""RoutineRptCode"" AND q.""RptCode"" = h.""RptCode"" ORDER BY q.""SrlNo"" LIMIT 1) p ON true WHERE h.""RoutineRptCode"" = $1 AND h.""RptCode"" = $2", StrRoutineRptCode, StrRptCode)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "Report code " & StrRptCode, "", ""), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Shadows Function FnDelete(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String) As String()
            Return FnDeleteRec(StrUnqId, {StrRoutineRptCode, StrRptCode})
        End Function

        ''' <summary>The approving side of FnUpdate: the XML's report is stored as approved, its parameters replacing the stored ones.</summary>
        Protected Overrides Sub FnPutApproved(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal drOld As DataRow, ByVal StrUsrId As String, ByVal StrDt As String)
            FnApproveHdr(StrUnqId, ds, ObjKeys, StrUsrId, StrDt)
            FnInsParams(StrUnqId, ds)
        End Sub

        ''' <summary>The grid's parameters (TBLCONTROL.RPTGRD_GrdXml), numbered in the grid's order, for the report of row 0 of the first table.</summary>
        Private Sub FnInsParams(ByVal StrUnqId As String, ByVal ds As DataSet)
            Dim ObjKeys() As Object = FnKeyVals(ds)
            Dim IntSrlNo As Integer = 0
            For Each drPrm As DataRow In FnGridRows(ds).Rows
                IntSrlNo += 1
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrSubTbl & """ (" & StrPrmCols & ") VALUES ($1, $2, $3, $4, $5, $6)",
                                           ObjKeys(0), ObjKeys(1), IntSrlNo, FnCell(drPrm, "ParamName"), FnCell(drPrm, "ParamVal"), FnCell(drPrm, "ParamTblName"))
            Next
        End Sub
    End Class
End Namespace
