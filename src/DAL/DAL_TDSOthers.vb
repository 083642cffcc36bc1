Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the upload of TDS on other payments. The uploaded rows are table SAM_tBrMst of
    ''' the screen XML (RowNumber, GLHeadId, PartyName, TDSAmt); a batch waits in SAM_tUnAuth under its
    ''' DPurpose and is posted on approval to SAM_tUpldBatch (type TDSOTH) and SAM_tTDSOthUpldDtl.
    ''' </summary>
    Public Class DAL_TDSOthers
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' "-1" when every uploaded row is good, else "0" and the bad rows (GLHeadId, RowNumber): a row
        ''' without a GL head or the party's name, or a tax amount that is not above zero.
        ''' </summary>
        Public Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""GLHeadId"", ""RowNumber"" FROM XMLTABLE('/*/SAM_tBrMst' PASSING CAST($1 AS xml) COLUMNS ""RowNumber"" text PATH 'RowNumber' DEFAULT '', ""GLHeadId"" text PATH 'GLHeadId' DEFAULT '', ""PartyName"" text PATH 'PartyName' DEFAULT '', ""TDSAmt"" text PATH 'TDSAmt' DEFAULT '') r " &
                                                     "WHERE ""GLHeadId"" = '' OR trim(""PartyName"") = '' OR CASE WHEN ""TDSAmt"" ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN ""TDSAmt""::numeric = 0 ELSE true END", StrXml)
            Return {If(ds.Tables(0).Rows.Count = 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' "A": posts the pending batch of the DPurpose given under a new header dated the business
        ''' date; "-1" and the number of rows posted, or "0" when it has no row or an amount is not a number. "R": "-1",
        ''' nothing to post (the rejection has dropped the pending batch).
        ''' </summary>
        Public Function FnInsertHdrDetl(ByVal StrUnqId As String, ByVal StrUsrId As String, ByVal StrDtTime As String, ByVal StrBusnsDt As String, ByVal StrDPurpose As String, ByVal StrTotRows As String, ByVal StrTotAmt As String, ByVal StrTotDrAmt As String, ByVal StrMode As String) As String()
            If StrMode = "R" Then Return {"-1", ""}
            Try
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tTDSOthUpldDtl"" SELECT b.""BatchId"", r.* FROM ""SAM_fnUpldBatch""('TDSOTH', $1, NULL, $1, $2, $3, $4, $5, $6, $7) b, " &
                    "XMLTABLE('/*/SAM_tBrMst' PASSING b.""ScreenXml"" COLUMNS ""RowNumber"" text PATH 'RowNumber', ""GLHeadId"" text PATH 'GLHeadId', ""PartyName"" text PATH 'PartyName', ""TDSAmt"" numeric PATH 'TDSAmt') r", StrDPurpose, StrBusnsDt, StrTotRows, StrTotAmt, StrTotDrAmt, StrUsrId, StrDtTime)
                Return {If(IntRows > 0, "-1", "0"), CStr(IntRows)}
            Catch ex As Npgsql.PostgresException When ex.SqlState.StartsWith("22")
                Return {"0", ""}
            End Try
        End Function
    End Class
End Namespace
