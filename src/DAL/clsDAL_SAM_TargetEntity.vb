Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_SAM_General.DAL_SAM_General
''' <summary>
''' Data access of the target screen: the targets (SAM_tTargetEnt, one row a TargetID) and their
''' history (SAM_tTargetEnt_H). The screen adds its approval and audit columns to the first table
''' of the XML it sends, whichever that is; the target's own columns come from its SAM_tTargetEnt
''' row. Saves answer the status, the message block and "".
''' </summary>
Public Class clsDAL_SAM_TargetEntity
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage
    Private Const StrTbl As String = "SAM_tTargetEnt"
    Private Const StrSame As String = "SELECT count(*) FROM ""SAM_tTargetEnt"" WHERE ""BrID"" = $1 AND ""Month"" = $2 AND ""Year"" = $3 AND ""Purpose"" = $4 AND ""FreqOption"" = $5 AND ""Deleted"" <> 'Y'"
    Private Shared ReadOnly StrCols() As String = {"TargetID", "BrID", "Month", "Year", "Purpose", "FreqOption", "TargetAmt"}
    Private Shared ReadOnly StrFlagCols() As String = {"Approve", "Deleted", "Reject", "SendToEdit", "RVersion", "CrtdBy", "CrtdDt", "LstModBy", "LstModDt", "ApprvdBy", "ApprvdDt", "LstApprvdBy", "LstApprvdDt"}

    ''' <summary>"0" when no target of the branch has the same month, year, purpose and duration, else their number.</summary>
    Public Function FnValidCheckFieldsForInsert(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrMonth As String, ByVal StrYear As String, ByVal StrPurpose As String, ByVal StrDuration As String) As String()
        Return {CStr(objtxn.FuncExecuteDS(StrUnqId, StrSame, StrBrId & "", StrMonth & "", StrYear & "", StrPurpose & "", StrDuration & "").Tables(0).Rows(0)(0)), ""}
    End Function

    ''' <summary>As FnValidCheckFieldsForInsert, leaving out the target being modified.</summary>
    Public Function FnValidCheckFieldsForModify(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrMonth As String, ByVal StrYear As String, ByVal StrPurpose As String, ByVal StrTargetId As String, ByVal StrDuration As String) As String()
        Return {CStr(objtxn.FuncExecuteDS(StrUnqId, StrSame & " AND ""TargetID"" <> $6", StrBrId & "", StrMonth & "", StrYear & "", StrPurpose & "", StrDuration & "", StrTargetId & "").Tables(0).Rows(0)(0)), ""}
    End Function

    ''' <summary>Stores the new target with the approval and audit columns the XML carries: "-1" and P006.</summary>
    Public Function FnsInsTargetEnt(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
        Dim lstCols As New List(Of String)
        Dim lstValues As New List(Of Object)
        FnAddCols(lstCols, lstValues, ds.Tables(StrTbl).Rows(0), StrCols)
        FnAddCols(lstCols, lstValues, ds.Tables(0).Rows(0), StrFlagCols)
        objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, lstCols) & """) VALUES (" & String.Join(", ", lstCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ")", lstValues.ToArray)
        Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), ""), ""}
    End Function

    ''' <summary>
    ''' Writes a save to the stored target by evOprtnTag. "MC": its values and the modifier, marked
    ''' changed (P001). "A": keeps the target in the history, then applies the values as approved
    ''' by evUsrId. "R": marks the change rejected. "D": marks the target deleted (P002). "-1" and
    ''' the message block, or "0" with E001 when the target is not stored.
    ''' </summary>
    Public Function FnsUpdInsTargetEnt(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As Boolean) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
        Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
        Dim StrTag As String = objTDll.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
        Dim StrLang As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim StrUsr As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId")
        Dim StrDt As String = objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt")
        Dim lstCols As New List(Of String)
        Dim lstValues As New List(Of Object)({dr("TargetID") & ""})
        Dim StrSet As String = ""
        Dim StrMsgCode As String = ""
        Select Case StrTag
            Case "MC"
                FnAddCols(lstCols, lstValues, dr, StrCols.Skip(1))
                FnAddCols(lstCols, lstValues, ds.Tables(0).Rows(0), {"LstModBy", "LstModDt"})
                StrSet = """SendToEdit"" = 'Y', "
                StrMsgCode = "P001"
            Case "A"
                Dim StrHist As String = String.Join(""", """, StrCols.Concat(StrFlagCols))
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" (""" & StrHist & """) SELECT """ & StrHist & """ FROM """ & StrTbl & """ WHERE ""TargetID"" = $1", dr("TargetID") & "")
                FnAddCols(lstCols, lstValues, dr, StrCols.Skip(1))
                lstCols.AddRange({"LstApprvdBy", "LstApprvdDt", "RVersion"})
                lstValues.AddRange({StrUsr, StrDt, StrDt})
                StrSet = """Approve"" = 'Y', ""Reject"" = 'N', ""SendToEdit"" = 'N', ""ApprvdBy"" = COALESCE(""ApprvdBy"", $" & (lstValues.Count - 2) & "), ""ApprvdDt"" = COALESCE(""ApprvdDt"", $" & (lstValues.Count - 1) & "), "
            Case "R"
                StrSet = """Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendToEdit"" = 'N', "
            Case "D"
                StrSet = """Deleted"" = 'Y', "
                StrMsgCode = "P002"
        End Select
        If StrTag = "R" OrElse StrTag = "D" Then
            lstCols.AddRange({"LstModBy", "LstModDt"})
            lstValues.AddRange({StrUsr, StrDt})
        End If
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET " & StrSet & String.Join(", ", lstCols.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 2))) & " WHERE ""TargetID"" = $1", lstValues.ToArray)
        If IntRows = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", StrLang, "MSG"), ""), ""}
        If StrMsgCode <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "PROCESS", objTDll.FNReadResource(StrMsgCode, StrLang, "MSG"), "")
        Return {"-1", StrErrMsg, ""}
    End Function

    ''' <summary>"-1" and the target (not deleted) in DataSet XML, or "0" when there is none.</summary>
    Public Function SelectEnty(ByVal StrUnqId As String, ByVal StrTargetId As String) As String()
        Return FnRtnRow(objtxn.FuncExecuteDS(StrUnqId, "SELECT """ & String.Join(""", """, StrCols) & """ FROM """ & StrTbl & """ WHERE ""TargetID"" = $1 AND ""Deleted"" <> 'Y'", StrTargetId & ""))
    End Function

    ''' <summary>"-1" and the target's SendToEdit, LstModBy and LstModDt, or "0" when it is not stored.</summary>
    Public Function DeleteEnty(ByVal StrUnqId As String, ByVal StrTargetId As String) As String()
        Return FnRtnRow(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """ WHERE ""TargetID"" = $1", StrTargetId & ""))
    End Function

    ''' <summary>"-1" and the history entry of the PKID given, or "0" when there is none.</summary>
    Public Function HistoryEnty(ByVal StrUnqId As String, ByVal StrPKID As String) As String()
        Return FnRtnRow(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1", StrPKID & ""))
    End Function

    Private Function FnRtnRow(ByVal ds As DataSet) As String()
        If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
        ds.Tables(0).TableName = StrTbl
        Return {"-1", objTDll.FnDSToXML(ds)}
    End Function
End Class
