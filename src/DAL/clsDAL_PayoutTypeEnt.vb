Imports TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Data access of the payout type screen: table SAM_tAcctPayOutTypeEnt, keyed by PayOutTypeID,
''' with its history SAM_tAcctPayOutTypeEnt_H. A new or changed payout type waits in the
''' unauthorised store under its ID until a second user approves or rejects it. The automatic
''' posting set-ups keep their records the same way and take these members with their own table.
''' </summary>
Public Class clsDAL_PayoutTypeEnt
    Protected objtxn As New DAComCon
    Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Protected objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Protected objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>The record's table; its history is the table of the same name ending in _H.</summary>
    Protected Overridable ReadOnly Property StrTbl As String = "SAM_tAcctPayOutTypeEnt"
    ''' <summary>The screen's columns, the key first, which the approved copy brings to the stored record.</summary>
    Protected Overridable ReadOnly Property StrCols As String() = {"PayOutTypeID", "PayOutTypeName", "DrPrdID", "DrBOId", "CrPrdID", "CrBOId"}

    Private ReadOnly Property StrKey As String
        Get
            Return " WHERE """ & StrCols(0) & """ = $1"
        End Get
    End Property

    ''' <summary>
    ''' Stores a new record, unapproved and awaiting approval, and its screen XML in the
    ''' unauthorised store: "-1", or "0" when the key is taken.
    ''' </summary>
    Public Function FnInserRec(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrScreenXml As String, ByVal StrScrId As String) As String()
        If FnInsertMain(StrUnqId, StrScreenXml, StrCrtdBy, StrCrtdDt)(0) <> "-1" Then Return {"0", ""}
        Return objuna.FnInsertUnAuth(StrUnqId, StrMnuId, StrMainVal, StrBrId, "", StrCrtdBy, StrCrtdDt, StrScreenXml)
    End Function

    ''' <summary>Inserts the record of the screen XML, unapproved and awaiting approval: "-1", or "0" when the key is taken.</summary>
    Protected Function FnInsertMain(ByVal StrUnqId As String, ByVal StrScreenXml As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String) As String()
        Dim ObjValues As New List(Of Object)(FnColValues(StrScreenXml))
        ObjValues.AddRange({StrCrtdBy, StrCrtdDt})
        Dim StrBy As String = "$" & (StrCols.Length + 1)
        Dim StrDt As String = "$" & (StrCols.Length + 2)
        Try
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, StrCols) & """, ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"") VALUES (" &
                                   String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ", 'N', 'N', 'Y', " & StrBy & ", " & StrDt & ", " & StrBy & ", " & StrDt & ")", ObjValues.ToArray)
        Catch ex As Npgsql.PostgresException When ex.SqlState = Npgsql.PostgresErrorCodes.UniqueViolation
            Return {"0", ""}
        End Try
        Return {"-1", ""}
    End Function

    ''' <summary>
    ''' Puts the changed screen XML in the unauthorised store (replacing a change already pending)
    ''' and marks the stored record as changed: "-1", or "0" when there is no such record.
    ''' </summary>
    Public Function FnUpdateRec(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrScreenXml As String, ByVal StrOprBrId As String, ByVal StrMode As String, ByVal StrScrId As String) As String()
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, StrMainVal, StrCrtdBy, StrCrtdDt)
        If IntRows = 0 Then Return {"0", ""}
        If objuna.FnFetchFrmUnAuth(StrUnqId, StrMnuId, StrMainVal, StrBrId)(0) = "-1" Then
            Return objuna.FnUpdateUnAuth(StrUnqId, StrMnuId, StrMainVal, StrBrId, "", StrScreenXml, StrCrtdBy, StrCrtdDt)
        End If
        Return objuna.FnInsertUnAuth(StrUnqId, StrMnuId, StrMainVal, StrBrId, "", StrCrtdBy, StrCrtdDt, StrScreenXml)
    End Function

    ''' <summary>
    ''' One user's approval. On the last one the stored record goes to the history and takes the
    ''' pending copy's values. Element 1 is the message code: P003 approved, P014 more approvals
    ''' needed ("-1" both); P007 nothing pending, P008 the maker or an earlier approver ("0").
    ''' </summary>
    Public Function FnApprove(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrApprvBy As String, ByVal StrApprvDt As String, ByVal StrMode As String) As String()
        Dim StrRet() As String = objuna.FnApprove(StrUnqId, StrMnuId, StrMainVal, StrBrId, StrApprvBy, StrApprvDt)
        Select Case StrRet(0)
            Case "1"
                Dim ObjValues As New List(Of Object)(FnColValues(objTDll.FnXMLToDS(StrRet(1)).Tables(0).Rows(0)(0)))
                ObjValues.AddRange({StrApprvBy, StrApprvDt})
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT nextval(pg_get_serial_sequence('""" & StrTbl & "_H""', 'HistPKID')), * FROM """ & StrTbl & """" & StrKey, StrMainVal)
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET " & String.Join(", ", StrCols.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 1))) &
                                           ", ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $" & (StrCols.Length + 1) & ", ""LstApprvdDt"" = $" & (StrCols.Length + 2) & StrKey, ObjValues.ToArray)
                objuna.FnDeleteUnAuth(StrUnqId, StrMnuId, StrMainVal, StrBrId)
                Return {"-1", "P003"}
            Case "2"
                Return {"-1", "P014"}
            Case "3"
                Return {"0", "P007"}
            Case Else
                Return {"0", "P008"}
        End Select
    End Function

    ''' <summary>
    ''' Drops the pending change; a record never approved is marked rejected. "-1" and P004, or "0"
    ''' and P007 when nothing is pending.
    ''' </summary>
    Public Function FnReject(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrMode As String, ByVal StrScreenXml As String, ByVal StrRejBy As String, ByVal StrRejDt As String) As String()
        If objuna.FnReject(StrUnqId, StrMnuId, StrMainVal, StrBrId)(0) <> "-1" Then Return {"0", "P007"}
        objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, StrMainVal, StrRejBy, StrRejDt)
        Return {"-1", "P004"}
    End Function

    ''' <summary>Saves the screen XML as a draft; element 1 is the draft's PKID.</summary>
    Public Function FnDraftConf(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrMainVal As String, ByVal StrBrId As String, ByVal StrScreenXml As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String) As String()
        Return objdraft.FnInsertDraft(StrUnqId, StrMnuId, StrMainVal, StrBrId, "", StrScreenXml, StrCrtdBy, StrCrtdDt)
    End Function

    ''' <summary>"1" and the record's SendToEdit, LstModBy and LstModDt when it exists, else "0".</summary>
    Public Function FnFetchRecStatus(ByVal StrUnqId As String, ByVal StrMainVal As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """" & StrKey, StrMainVal)
        If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
        Return {"1", objTDll.FnDSToXML(ds)}
    End Function

    ''' <summary>Puts the stored record's values in the screen's row: "-1", or "0" and V017 when there is none.</summary>
    Public Function FnSelect(ByVal StrUnqId As String, ByVal StrMainVal As String, ByVal ds As DataSet) As String()
        Return FnFillRow(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & """" & StrKey, StrMainVal), ds)
    End Function

    ''' <summary>
    ''' As FnSelect, for an approved record only: "0" and P019 when the record is not approved, or
    ''' V017 when there is none.
    ''' </summary>
    Public Function FnGetView(ByVal StrUnqId As String, ByVal StrMainVal As String, ByVal ds As DataSet) As String()
        Dim dsRec As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & """" & StrKey, StrMainVal)
        If dsRec.Tables(0).Rows.Count > 0 AndAlso dsRec.Tables(0).Rows(0)("Approve") & "" <> "Y" Then Return {"0", "P019"}
        Return FnFillRow(dsRec, ds)
    End Function

    ''' <summary>The history entry of the PKID given, as the record's table.</summary>
    Public Function FnSelectHistory(ByVal StrUnqId As String, ByVal StrPKID As String) As DataSet
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1", StrPKID)
        ds.Tables(0).TableName = StrTbl
        Return ds
    End Function

    Public Function FnDelete(ByVal StrUnqId As String, ByVal StrMainVal As String) As String()
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrMainVal)
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>The values of the screen's columns in the record's row of the screen XML; Nothing for a column it lacks.</summary>
    Private Function FnColValues(ByVal StrScreenXml As String) As Object()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrScreenXml).Tables(StrTbl).Rows(0)
        Return StrCols.Select(Function(StrCol) If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)).ToArray
    End Function

    ''' <summary>Copies every column of the record found into the screen's row, adding the columns it lacks: "-1", or "0" and V017 when none was found.</summary>
    Protected Function FnFillRow(ByVal dsRec As DataSet, ByVal ds As DataSet) As String()
        If dsRec.Tables(0).Rows.Count = 0 Then Return {"0", "V017"}
        Dim dt As DataTable = ds.Tables(StrTbl)
        For Each dc As DataColumn In dsRec.Tables(0).Columns
            If Not dt.Columns.Contains(dc.ColumnName) Then dt.Columns.Add(dc.ColumnName)
            dt.Rows(0)(dc.ColumnName) = dsRec.Tables(0).Rows(0)(dc)
        Next
        Return {"-1", ""}
    End Function
End Class
