Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the sequence creator: the sequences of a purpose, one a branch, in the
    ''' framework's SAM_tSeqInitial (so DAComCon_SeqCreator hands them out), with their history in
    ''' SAM_tSeqInitial_H (one version a HistPKID). The screen sends the sequences as the grid XML
    ''' in TBLCONTROL.GRDItems_GrdXml (BrId, Prefix, Suffix, StartVal, IncrBy) and gets them back there.
    ''' The record is kept as clsDAL_A_CTransferMapping_Add keeps it, but its rows are written through
    ''' the sequence creator and a sequence kept keeps its current value.
    ''' </summary>
    Public Class DAL_SAMSequenceCreator
        Inherits clsDAL_A_CTransferMapping_Add

        Private objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tSeqInitial"
        Protected Overrides ReadOnly Property StrKeyCols As String() = {"Purpose"}
        Protected Overrides ReadOnly Property StrRowCols As String() = {"BrId", "Prefix", "Suffix", "StartVal", "IncrBy", "CurrVal"}
        Protected Overrides ReadOnly Property BlnSrlNo As Boolean = False
        Protected Overrides ReadOnly Property StrOrder As String = """BrId"""
        Protected Overrides ReadOnly Property StrGrid As String = "GRDItems_GrdXml"

        ''' <summary>"-1" and every history version of the purpose's sequences as grid XML, "0" when there is none.</summary>
        Public Overrides Function FnSelect_H(ByVal StrUnqId As String, ByVal StrPurpose As String) As String()
            Dim dt As DataTable = FnHistRows(StrUnqId, """Purpose"" = $1", StrPurpose)
            Return {If(dt.Rows.Count > 0, "-1", "0"), FnGridXml(dt)}
        End Function

        ''' <summary>The grid's sequences become the purpose's approved ones; those no longer in the grid go.</summary>
        Protected Overrides Sub FnPutApproved(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal drOld As DataRow, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim StrBrIds As String = String.Join(",", FnGridRows(ds).Rows.Cast(Of DataRow).Select(Function(dr) dr("BrId") & ""))
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """ WHERE ""Purpose"" = $1 AND NOT ""BrId"" = ANY (string_to_array($2, ','))", ObjKeys(0), StrBrIds)
            FnInsRows(StrUnqId, ds, ObjKeys, "Y", StrUsrId, StrDt, StrUsrId, StrDt)
        End Sub

        ''' <summary>
        ''' Creates the grid's new sequences through DAComCon_SeqCreator and changes the prefix,
        ''' suffix, step and first value of those already there; then gives all the purpose's
        ''' sequences the status given (SendtoEdit "Y" while not approved), a sequence's creator
        ''' staying as it was.
        ''' </summary>
        Protected Overrides Sub FnInsRows(ByVal StrUnqId As String, ByVal ds As DataSet, ByVal ObjKeys() As Object, ByVal StrApprove As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrUsrId As String, ByVal StrDt As String)
            Dim StrPurpose As String = ObjKeys(0)
            For Each dr As DataRow In FnGridRows(ds).Rows
                Dim StrBrId As String = FnCellOr(dr, "BrId", "")
                Dim IntStart As Long = CLng(FnCellOr(dr, "StartVal", "1"))
                Dim IntIncr As Long = CLng(FnCellOr(dr, "IncrBy", "1"))
                Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Prefix"" = $3, ""Suffix"" = $4, ""StartVal"" = $5, ""IncrBy"" = $6 WHERE ""Purpose"" = $1 AND ""BrId"" = $2", StrPurpose, StrBrId, FnCellOr(dr, "Prefix", ""), FnCellOr(dr, "Suffix", ""), IntStart, IntIncr)
                If IntRows = 0 Then
                    objSeq.InitializeSeqProperties(StrUnqId, StrPurpose, IntStart, IntIncr, FnCellOr(dr, "Prefix", ""), FnCellOr(dr, "Suffix", ""), "", StrBrId, "", "", "", 0)
                    objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""StartVal"" = $3 WHERE ""Purpose"" = $1 AND ""BrId"" = $2", StrPurpose, StrBrId, IntStart)
                End If
            Next
            objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Approve"" = $2, ""Reject"" = 'N', ""SendtoEdit"" = CASE WHEN $2 = 'Y' THEN 'N' ELSE 'Y' END, ""CrtdBy"" = coalesce(""CrtdBy"", $3), ""CrtdDt"" = coalesce(""CrtdDt"", $4), ""LstModBy"" = $3, ""LstModDt"" = $4, ""LstApprvdBy"" = CASE WHEN $2 = 'Y' THEN $3 END, ""LstApprvdDt"" = CASE WHEN $2 = 'Y' THEN $4 END WHERE ""Purpose"" = $1",
                                       StrPurpose, StrApprove, StrUsrId, StrDt)
        End Sub

        ''' <summary>The grid cell, or the default when the column is missing or the cell empty.</summary>
        Private Function FnCellOr(ByVal dr As DataRow, ByVal StrCol As String, ByVal StrDefault As String) As String
            If Not dr.Table.Columns.Contains(StrCol) OrElse dr(StrCol) & "" = "" Then Return StrDefault
            Return dr(StrCol)
        End Function
    End Class
End Namespace
