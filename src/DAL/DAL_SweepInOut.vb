Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the sweep in and out upload. The uploaded rows are table SAM_tBrMst of the screen
    ''' XML (RowNumber, GLHeadId, AcctId, SweepType I or O, Amount), the batch's totals are Totrows and
    ''' Totamt of SAM_tPurpose; a batch waits in SAM_tUnAuth under its DPurpose and is posted on
    ''' approval to SAM_tUpldBatch (type SWEEP) and SAM_tSweepUpldDtl.
    ''' </summary>
    Public Class DAL_SweepInOut
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private Const StrRows As String = "XMLTABLE('/*/SAM_tBrMst' PASSING CAST($1 AS xml) COLUMNS ""RowNumber"" text PATH 'RowNumber' DEFAULT '', ""GLHeadId"" text PATH 'GLHeadId' DEFAULT '', ""AcctId"" text PATH 'AcctId' DEFAULT '', ""SweepType"" text PATH 'SweepType' DEFAULT '', ""Amount"" text PATH 'Amount' DEFAULT '') r"

        ''' <summary>
        ''' "0" when the upload holds no row to sweep; else "-1" and the rows that fail a check
        ''' (GLHeadId, RowNumber), none when all pass: a row without a GL head or account, a sweep
        ''' type other than I or O, or an amount that is not above zero.
        ''' </summary>
        Public Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""GLHeadId"", ""RowNumber"" FROM " & StrRows & " WHERE ""GLHeadId"" = '' OR ""AcctId"" = '' OR ""SweepType"" NOT IN ('I', 'O') " &
                                                     "OR CASE WHEN ""Amount"" ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN ""Amount""::numeric = 0 ELSE true END", StrXml)
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM " & StrRows, StrXml).Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "-1" when every row passes FnValidationchk and the rows' count and amounts add up to the
        ''' batch's Totrows and Totamt, else "0".
        ''' </summary>
        Public Function FnValidationData(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim StrChk() As String = FnValidationchk(StrXml, StrUnqId)
            If StrChk(0) <> "-1" OrElse objTDll.FnXMLToDS(StrChk(1)).Tables(0).Rows.Count > 0 Then Return {"0", ""}
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM XMLTABLE('/*/SAM_tPurpose' PASSING CAST($1 AS xml) COLUMNS ""Totrows"" text PATH 'Totrows', ""Totamt"" text PATH 'Totamt') p, " &
                                                     "(SELECT count(*) AS ""RowCnt"", sum(""Amount""::numeric) AS ""AmtSum"" FROM " & StrRows & ") t WHERE p.""Totrows"" = t.""RowCnt""::text AND CASE WHEN p.""Totamt"" ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN p.""Totamt""::numeric = t.""AmtSum"" ELSE false END", StrXml)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' "A": posts the pending batch of the DPurpose given under a new header dated the business
        ''' date; "-1" and the number of sweeps posted, or "0" when it has no row or an amount is not a number. "R":
        ''' "-1", nothing to post (the rejection has dropped the pending batch).
        ''' </summary>
        Public Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrBusnsDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrTotDrAmt As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Try
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tSweepUpldDtl"" SELECT b.""BatchId"", r.* FROM ""SAM_fnUpldBatch""('SWEEP', $1, NULL, $1, $2, $3, $4, $5, $6, $7) b, " &
                    "XMLTABLE('/*/SAM_tBrMst' PASSING b.""ScreenXml"" COLUMNS ""RowNumber"" text PATH 'RowNumber', ""GLHeadId"" text PATH 'GLHeadId', ""AcctId"" text PATH 'AcctId', ""SweepType"" text PATH 'SweepType', ""Amount"" numeric PATH 'Amount') r", StrDPurpose, StrBusnsDt, StrTotRows, StrTotAmt, StrTotDrAmt, StrUsrId, StrDtTime)
                Return {If(IntRows > 0, "-1", "0"), CStr(IntRows)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
