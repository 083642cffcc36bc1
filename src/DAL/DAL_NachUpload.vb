Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the NACH mandate upload screen (rows: Umrn, Acctid, Amount, DueDt; a UMRN is
    ''' posted once), and of the upload screens that inherit it (OM_FAUpload,
    ''' OM_FutureMarkingUpld, OM_HighEdu, OM_LSWant, OM_Micrupload, OM_NHBClaim). The flow (value
    ''' date, View check, approval posting to SAM_tUpldHdr and the screen's table, rejection) is
    ''' DAL_BRSUpload's; these screens add the count of batches posted from a file of a name.
    ''' </summary>
    Public Class DAL_NachUpload
        Inherits DAL_BRSUpload
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

        Public Sub New()
            MyBase.New("SAM_tNachUpldDtl", "Umrn", "Amount", {"Umrn", "Acctid", "Amount", "DueDt"}, True, True)
        End Sub

        ''' <summary>A screen of this kind: as DAL_BRSUpload's, its key either once in a batch and never posted before (BlnUnqKey) or free to repeat.</summary>
        Protected Sub New(ByVal StrDtlTbl As String, ByVal StrKeyCol As String, ByVal StrAmtCol As String, ByVal BlnUnqKey As Boolean, ByVal StrCols() As String)
            MyBase.New(StrDtlTbl, StrKeyCol, StrAmtCol, StrCols, BlnUnqKey, BlnUnqKey)
        End Sub

        ''' <summary>The number of batches already posted to the screen's table from the file of that name.</summary>
        Public Function FnFilepathValidation(ByVal StrUnqId As String, ByVal StrFilePath As String) As String()
            Dim ds As DataSet = FnExecuteOwnDS(StrUnqId, "SELECT count(*) FROM ""SAM_tUpldHdr"" h WHERE h.""FileName"" = $1 AND EXISTS (SELECT 1 FROM """ & StrDtlTbl & """ d WHERE d.""BatchNo"" = h.""BatchNo"")", StrFilePath)
            Return {CStr(ds.Tables(0).Rows(0)(0)), ""}
        End Function

        ''' <summary>
        ''' Runs a query on the key's connection; a key with no open connection (a handler that asks
        ''' for these calls before any other sets no key) gets one for this query alone.
        ''' </summary>
        Protected Function FnExecuteOwnDS(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As DataSet
            Dim BlnOwn As Boolean = objtxn.FuncCreateConnection(StrUnqId, objBConfg.GetCnStr)
            Try
                Return objtxn.FuncExecuteDS(StrUnqId, StrSql, ObjValues)
            Finally
                If BlnOwn Then objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function
    End Class
End Namespace
