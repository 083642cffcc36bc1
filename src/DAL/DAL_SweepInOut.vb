Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the sweep in and out upload: rows RowNumber, GLHeadId, AcctId (which a row
    ''' needs), SweepType (I or O) and Amount, posted to SAM_tSweepUpldDtl. The flow is
    ''' DAL_ServiceTax's, but its View takes FnValidationchk's bad rows as a list and lets
    ''' FnValidationData decide.
    ''' </summary>
    Public Class DAL_SweepInOut
        Inherits DAL_ServiceTax

        Public Sub New()
            MyBase.New("SAM_tSweepUpldDtl", {"RowNumber text", "GLHeadId text", "AcctId text", "SweepType text", "Amount numeric"}, "Amount", "trim(""AcctId"") = '' OR ""SweepType"" NOT IN ('I', 'O')")
        End Sub

        ''' <summary>"0" when the upload holds no row to sweep; else "-1" and the bad rows of DAL_ROIUpload's check, none when all pass.</summary>
        Public Overrides Function FnValidationchk(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            If Not objTDll.FnXMLToDS(StrXml).Tables.Contains(StrRowTbl) Then Return {"0", ""}
            Return {"-1", MyBase.FnValidationchk(StrXml, StrUnqId)(1)}
        End Function

        ''' <summary>
        ''' "-1" when every row passes FnValidationchk and the rows' count and amounts add up to the
        ''' batch's Totrows and Totamt (SAM_tPurpose), else "0".
        ''' </summary>
        Public Function FnValidationData(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            If MyBase.FnValidationchk(StrXml, StrUnqId)(0) <> "-1" Then Return {"0", ""}
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT p.""Totrows"" FROM XMLTABLE('/*/SAM_tPurpose' PASSING CAST($1 AS xml) COLUMNS ""Totrows"" text PATH 'Totrows', ""Totamt"" text PATH 'Totamt') p, " &
                                                     "(SELECT count(*) AS ""RowCnt"", sum(""Amount"") AS ""AmtSum"" FROM XMLTABLE('/*/" & StrRowTbl & "' PASSING CAST($1 AS xml) COLUMNS ""Amount"" numeric PATH 'Amount') r) t " &
                                                     "WHERE p.""Totrows"" = t.""RowCnt""::text AND CASE WHEN p.""Totamt"" ~ '^[0-9]{1,15}(\.[0-9]{1,2})?$' THEN p.""Totamt""::numeric = t.""AmtSum"" ELSE false END", StrXml)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
