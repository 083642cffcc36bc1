Imports TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Data access of the screen data source screen: the XML details of one screen and business
''' operation (SAM_tBOGrdDetls, keyed "ScrID|OprtnID", with its history SAM_tBOGrdDetls_H), checked
''' against the screens (SAM_tScrMst, their fields SAM_tScrFldMst) and the business operations
''' (SAM_tBusnsOprtnMst, their heads SAM_tBusnsOprtnDetls).
''' </summary>
Public Class clsDAL_SAMDataScr
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const StrTbl As String = "SAM_tBOGrdDetls"
    Private Const StrKey As String = " WHERE ""ScrID"" || '|' || ""OprtnID"" = $1"
    Private Shared ReadOnly StrCols() As String = {"ScrID", "OprtnID", "XMLID", "XMLDet1", "XMLDet2", "XMLDet3", "Approve", "Reject", "SendtoEdit", "CrtdBy", "CrtdDt", "LstModBy", "LstModDt", "ApprvdBy", "ApprvdDt", "LstApprvdBy", "LstApprvdDt", "RVersion"}

    ''' <summary>Inserts the record of row 0 of the first table: "-1", or "0" when the key is taken.</summary>
    Public Function FnInsertDataScr(ByVal StrUnqId As String, ByVal DSIns As DataSet, ByVal StrLang As String, ByVal StrErrMsg As String, ByVal StrMnuId As String, ByVal StrScrId As String) As String()
        Dim dr As DataRow = DSIns.Tables(0).Rows(0)
        Dim ObjValues() As Object = StrCols.Select(Function(StrCol) If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)).ToArray
        Try
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, StrCols) & """) VALUES (" & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ")", ObjValues)
            Return {"-1", ""}
        Catch ex As Npgsql.PostgresException When ex.SqlState = Npgsql.PostgresErrorCodes.UniqueViolation
            Return {"0", ""}
        End Try
    End Function

    ''' <summary>
    ''' The main record's side of a save. "MC" marks it as changed and awaiting approval; "A" keeps
    ''' the old record in the history and applies the approved XML; "R" drops the pending change,
    ''' and a record never approved is marked rejected. "-1" when the record was there, else "0".
    ''' </summary>
    Public Function fnUpdApprDatascr(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrMnuId As String, ByVal StrScrId As String) As String()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(StrTbl).Rows(0)
        Dim StrMainVal As String = dr("ScrID") & "|" & dr("OprtnID")
        Dim IntRows As Integer
        Select Case StrMode
            Case "MC"
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, StrMainVal, StrUsrId, StrDt)
            Case "A"
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" (""" & String.Join(""", """, StrCols) & """) SELECT """ & String.Join(""", """, StrCols) & """ FROM """ & StrTbl & """" & StrKey, StrMainVal)
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""XMLID"" = $2, ""XMLDet1"" = $3, ""XMLDet2"" = $4, ""XMLDet3"" = $5, ""ApprvdBy"" = CASE WHEN ""Approve"" = 'Y' THEN ""ApprvdBy"" ELSE $6 END, ""ApprvdDt"" = CASE WHEN ""Approve"" = 'Y' THEN ""ApprvdDt"" ELSE $7 END, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $6, ""LstApprvdDt"" = $7, ""RVersion"" = $7" & StrKey,
                                                     StrMainVal, dr("XMLID"), dr("XMLDet1"), dr("XMLDet2"), dr("XMLDet3"), StrUsrId, StrDt)
            Case "R"
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, StrMainVal, StrUsrId, StrDt)
        End Select
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>The fields of a screen: field ID, then field name.</summary>
    Public Function FnSelcScrID(ByVal StrUnqId As String, ByVal StrScrId As String) As DataSet
        Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""FldID"", ""FldName"" FROM ""SAM_tScrFldMst"" WHERE ""ScrID"" = $1 ORDER BY ""FldID""", StrScrId)
    End Function

    ''' <summary>The head names of a business operation.</summary>
    Public Function FnSelectHeadNme(ByVal StrUnqId As String, ByVal StrOprtnId As String) As DataSet
        Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HeadName"" FROM ""SAM_tBusnsOprtnDetls"" WHERE ""OprtnId"" = $1 ORDER BY ""HeadName""", StrOprtnId)
    End Function

    Public Function FnSelchkScrIDExst(ByVal StrUnqId As String, ByVal StrScrId As String) As DataSet
        Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ScrID"" FROM ""SAM_tScrMst"" WHERE ""ScrID"" = $1", StrScrId)
    End Function

    ''' <summary>The business operation when it belongs to one of the menus of the comma-separated list.</summary>
    Public Function FnSelchkOprtnIDExst(ByVal StrUnqId As String, ByVal StrMnuIdLst As String, ByVal StrOprtnId As String) As DataSet
        Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""OprtnId"" FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $2 AND ""MnuId"" = ANY (string_to_array($1, ','))", StrMnuIdLst, StrOprtnId)
    End Function

    Public Function fnSelChkMainTableRec(ByVal StrUnqId As String, ByVal StrMainVal As String) As DataSet
        Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ScrID"" FROM """ & StrTbl & """" & StrKey, StrMainVal)
    End Function

    ''' <summary>"1" and the record's SendToEdit, LstModBy and LstModDt when it exists, else "0".</summary>
    Public Function FnFetchRecStatus(ByVal StrUnqId As String, ByVal StrMainVal As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM """ & StrTbl & """" & StrKey, StrMainVal)
        If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
        Return {"1", objTDll.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' The screen's DataSet with the stored record (without XMLDet2, which the screen rebuilds) in
    ''' place of its SAM_tBOGrdDetls table: "-1", or "0" and the DataSet unchanged when there is none.
    ''' </summary>
    Public Function FnSelectFrmMain(ByVal StrUnqId As String, ByVal StrMainVal As String, ByVal ds As DataSet) As String()
        Dim dsRec As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ScrID"", ""OprtnID"", ""XMLID"", ""XMLDet1"", ""XMLDet3"" FROM """ & StrTbl & """" & StrKey, StrMainVal)
        If dsRec.Tables(0).Rows.Count = 0 Then Return {"0", objTDll.FnDSToXML(ds)}
        Dim dsRes As New DataSet(ds.DataSetName)
        For Each dt As DataTable In ds.Tables
            dsRes.Tables.Add(If(dt.TableName = StrTbl, FnNameTbl(dsRec).Tables(0).Copy, dt.Copy))
        Next
        Return {"-1", objTDll.FnDSToXML(dsRes)}
    End Function

    Public Function fnSelDataScrView(ByVal StrUnqId As String, ByVal StrMainVal As String) As DataSet
        Return FnNameTbl(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & """" & StrKey, StrMainVal))
    End Function

    ''' <summary>The history entry of the PKID given, as table SAM_tBOGrdDetls.</summary>
    Public Function FnSelectHistory(ByVal StrUnqId As String, ByVal StrPKID As String) As DataSet
        Return FnNameTbl(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1", StrPKID))
    End Function

    Public Function FnDelete(ByVal StrUnqId As String, ByVal StrMainVal As String) As String()
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrMainVal)
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    Private Function FnNameTbl(ByVal ds As DataSet) As DataSet
        ds.Tables(0).TableName = StrTbl
        Return ds
    End Function
End Class
