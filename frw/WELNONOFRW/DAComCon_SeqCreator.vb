Namespace FRW.TTSeqCreator
    ''' <summary>
    ''' Sequence numbers by purpose and branch (table SAM_tSeqInitial). A value is the sequence's
    ''' prefix, its number and its suffix; answers are XML of one row with the column Value.
    ''' Every call runs on the connection and transaction of the key given.
    ''' </summary>
    Public Class DAComCon_SeqCreator
        Private objtxn As New DAComCon
        Private objTDll As New TTDeveloper.StrManip
        Private Const StrValue As String = """Prefix"" || ""CurrVal"" || ""Suffix"" AS ""Value"""

        ''' <summary>Creates the sequence of a purpose and branch, whose first value is IntStartVal.</summary>
        Public Sub InitializeSeqProperties(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal IntStartVal As Long, ByVal IntIncrBy As Long, ByVal StrPrefix As String, ByVal StrSuffix As String, ByVal StrPadLen As String, ByVal StrBrId As String, ByVal StrRsvd1 As String, ByVal StrRsvd2 As String, ByVal StrRsvd3 As String, ByVal IntMaxVal As Long)
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tSeqInitial"" (""Purpose"", ""BrId"", ""Prefix"", ""Suffix"", ""IncrBy"", ""CurrVal"") VALUES ($1, $2, $3, $4, $5, $6 - $5)", StrPurpose, StrBrId & "", StrPrefix & "", StrSuffix & "", IntIncrBy, IntStartVal)
        End Sub

        ''' <summary>The last value given, or "" when the sequence does not exist.</summary>
        Public Function GetCurrentValue(ByVal StrUnqId As String, ByVal StrPurpose As String, Optional ByVal StrBrId As String = "") As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrValue & " FROM ""SAM_tSeqInitial"" WHERE ""Purpose"" = $1 AND ""BrId"" = $2", StrPurpose, StrBrId)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>
        ''' The next value, without taking it. A sequence not yet created starts at 1, step 1; StrSuffix,
        ''' where given, is put after the sequence's own suffix.
        ''' </summary>
        Public Function GetNextValue(ByVal StrUnqId As String, ByVal StrPurpose As String, Optional ByVal StrBrId As String = "", Optional ByVal StrSuffix As String = "", Optional ByVal StrRsvd As String = "") As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT coalesce((SELECT ""Prefix"" || (""CurrVal"" + ""IncrBy"") || ""Suffix"" FROM ""SAM_tSeqInitial"" WHERE ""Purpose"" = $1 AND ""BrId"" = $2), '1') || $3 AS ""Value""", StrPurpose, StrBrId & "", StrSuffix & "")
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>
        ''' Takes the value the caller proposes when it is a number above the last one given, making
        ''' the sequence at that value when there is none (Changed "0"); otherwise takes the next
        ''' value (Changed "1"). Answers Value and Changed.
        ''' </summary>
        Public Function SetNextValue(ByVal StrUnqId As String, ByVal StrCurVal As String, ByVal StrPurpose As String, Optional ByVal StrRsvd As String = "", Optional ByVal StrBrId As String = "") As String
            Dim IntProposed As Long
            Dim ds As DataSet
            If Long.TryParse(StrCurVal, IntProposed) Then
                ds = objtxn.FuncExecuteDS(StrUnqId, "INSERT INTO ""SAM_tSeqInitial"" (""Purpose"", ""BrId"", ""CurrVal"") VALUES ($1, $2, $3) ON CONFLICT (""Purpose"", ""BrId"") DO UPDATE SET ""CurrVal"" = $3 WHERE ""SAM_tSeqInitial"".""CurrVal"" < $3 RETURNING $4 AS ""Value"", '0' AS ""Changed""", StrPurpose, StrBrId & "", IntProposed, StrCurVal)
                If ds.Tables(0).Rows.Count > 0 Then Return objTDll.FnDSToXML(ds)
            End If
            ds = objtxn.FuncExecuteDS(StrUnqId, "INSERT INTO ""SAM_tSeqInitial"" (""Purpose"", ""BrId"") VALUES ($1, $2) ON CONFLICT (""Purpose"", ""BrId"") DO UPDATE SET ""CurrVal"" = ""SAM_tSeqInitial"".""CurrVal"" + ""SAM_tSeqInitial"".""IncrBy"" RETURNING ""Prefix"" || ""CurrVal"" || ""Suffix"" AS ""Value"", '1' AS ""Changed""", StrPurpose, StrBrId & "")
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
