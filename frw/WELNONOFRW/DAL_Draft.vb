Namespace FRW.TTDraft
    ''' <summary>
    ''' Drafts (table SAM_tDraft): a screen's XML saved unfinished, found again by its PKID.
    ''' Every call runs on the connection and transaction of the key given.
    ''' </summary>
    Public Class DAL_Draft
        Private objtxn As New DAComCon
        Private objTDll As New TTDeveloper.StrManip

        ''' <summary>Saves a draft; element 1 is its PKID.</summary>
        Public Function FnInsertDraft(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, ByVal StrExtVal As String, ByVal StrScreenXml As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "INSERT INTO ""SAM_tDraft"" (""MnuId"", ""TblVal"", ""BrId"", ""ExtVal"", ""ScreenXml"", ""CrtdBy"", ""CrtdDt"") VALUES ($1, $2, $3, $4, $5, $6, $7) RETURNING ""PKID""", StrMnuId, StrTblVal, StrBrId, StrExtVal, StrScreenXml, StrCrtdBy, StrCrtdDt)
            Return {"-1", CStr(ds.Tables(0).Rows(0)(0))}
        End Function

        ''' <summary>"-1" and the draft (its first cell the screen XML, again as XmlStr, the name the screens read), or "0" and an empty table.</summary>
        Public Function FnGetDraft(ByVal StrUnqId As String, ByVal StrPKID As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ScreenXml"", ""PKID"", ""MnuId"", ""TblVal"", ""BrId"", ""CrtdBy"", ""CrtdDt"", ""ScreenXml"" AS ""XmlStr"" FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID)
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnUpdateDraft(ByVal StrUnqId As String, ByVal StrPKID As String, ByVal StrTblVal As String, ByVal StrScreenXml As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tDraft"" SET ""TblVal"" = $2, ""ScreenXml"" = $3, ""CrtdBy"" = $4, ""CrtdDt"" = $5 WHERE ""PKID""::text = $1", StrPKID, StrTblVal, StrScreenXml, StrCrtdBy, StrCrtdDt)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Public Function FnDeleteDraft(ByVal StrUnqId As String, ByVal StrPKID As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tDraft"" WHERE ""PKID""::text = $1", StrPKID)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
