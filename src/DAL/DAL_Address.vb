Imports TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Addresses of branches, customers and other entities (table SAM_tAddDetl), kept by purpose
''' ("BRAN", "CUS", ... in any case), key and sub key, one row an address type.
''' </summary>
Public Class DAL_Address
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private Const StrTbl As String = "SAM_tAddDetl"
    Private Shared ReadOnly StrKeyCols() As String = {"PURPOSE", "ID", "SUBID", "ADDTYPE"}
    Private Shared ReadOnly StrAddCols() As String = {"ADDR1", "ADDR2", "ADDR3", "CITY", "STATE", "COUNTRY", "PINCODE", "PHONE", "EMAIL"}
    Private Shared ReadOnly StrAudCols() As String = {"CRTDBY", "CRTDDT", "LSTMODBY", "LSTMODDT", "LSTAPPRVDBY", "LSTAPPRVDDT", "APPROVE", "REJECT", "SENDTOEDIT"}

    ''' <summary>
    ''' The addresses of one entity as table SAM_tAddDetl: "-1" and the DataSet XML, or "0" and ""
    ''' when it has none. Runs on the key's connection, or on one of its own when the key has none.
    ''' </summary>
    Public Function FuncFetchAddDetail(ByVal StrUnqId As String, ByVal StrId As String, ByVal StrPurpose As String, Optional ByVal StrSubId As String = "") As String()
        Dim BlnOwnConn As Boolean = objtxn.FuncCreateConnection(StrUnqId, objConfig.GetCnStr)
        Try
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & """ WHERE ""PURPOSE"" = upper($1) AND ""ID"" = $2 AND ""SUBID"" = $3 ORDER BY ""ADDTYPE""", StrPurpose & "", StrId & "", StrSubId & "")
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            ds.Tables(0).TableName = StrTbl
            Return {"-1", objTDll.FnDSToXML(ds)}
        Finally
            If BlnOwnConn Then objtxn.FuncCloseConnection(StrUnqId)
        End Try
    End Function

    ''' <summary>
    ''' Writes an address set on the key's transaction: each row of the first table is one address
    ''' type (ADDTYPE) of the entity that row 0 names by PURPOSE, ID and SUBID; the audit columns
    ''' row 0 carries are stamped on every row, those it lacks keep their stored values. A row
    ''' already stored is replaced, so the set may be sent again. "-1", or "0" when row 0 names no
    ''' entity. The callers pass StrTxnFlag "Y" and StrSubId "", which change nothing here.
    ''' </summary>
    Public Function FuncSetToDB(ByVal StrUnqId As String, ByVal StrAddXml As String, ByVal StrTxnFlag As String, ByVal StrSubId As String) As String()
        Dim dt As DataTable = objTDll.FnXMLToDS(StrAddXml).Tables(0)
        Dim StrSet() As String = StrKeyCols.Take(3).Concat(StrAudCols).Select(Function(StrCol) If(dt.Columns.Contains(StrCol), If(IsDBNull(dt.Rows(0)(StrCol)), Nothing, CStr(dt.Rows(0)(StrCol))), Nothing)).ToArray
        If String.IsNullOrEmpty(StrSet(0)) OrElse String.IsNullOrEmpty(StrSet(1)) Then Return {"0", ""}
        StrSet(0) = StrSet(0).ToUpper
        StrSet(2) = StrSet(2) & ""
        Dim StrCols() As String = StrKeyCols.Take(3).Concat(StrAudCols).Concat(StrKeyCols.Skip(3)).Concat(StrAddCols).ToArray
        Dim StrSql As String = "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, StrCols) & """) VALUES (" & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ") ON CONFLICT (""" & String.Join(""", """, StrKeyCols) & """) DO UPDATE SET " &
            String.Join(", ", StrAudCols.Select(Function(StrCol) """" & StrCol & """ = COALESCE(EXCLUDED.""" & StrCol & """, """ & StrTbl & """.""" & StrCol & """)").Concat(StrAddCols.Select(Function(StrCol) """" & StrCol & """ = EXCLUDED.""" & StrCol & """")))
        For Each dr As DataRow In dt.Rows
            Dim ObjRow() As Object = StrKeyCols.Skip(3).Concat(StrAddCols).Select(Function(StrCol) If(dt.Columns.Contains(StrCol) AndAlso Not IsDBNull(dr(StrCol)), CStr(dr(StrCol)), If(StrCol = "ADDTYPE", "", Nothing))).ToArray
            objtxn.FuncExecuteNonQuery(StrUnqId, StrSql, StrSet.Cast(Of Object).Concat(ObjRow).ToArray)
        Next
        Return {"-1", ""}
    End Function
End Class
