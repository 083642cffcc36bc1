Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the UI mapping screen: which business operations (and so which menu
    ''' operations) a screen serves. The header SAM_tBusnsOprtnUIMapng (keyed ScrID) holds its
    ''' approval state, SAM_tBusnsOprtnUIMapngDtl the operations, SAM_tBusnsOprtnUIMapng_H the
    ''' history. The screen sends the operations as rows with an OprtnId in TBLCONTROL's
    ''' Details_GrdXml. The saves take the screen XML with its entity variables (the menu of the
    ''' screen is its evMnuId) and, having no key, run in a transaction of their own. The save steps
    ''' are the screen master's (clsDAL_ScreenMaster); the operations are written after an applied save.
    ''' </summary>
    Public Class clsDAL_UIMapping
        Inherits clsDAL_ScreenMaster

        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tBusnsOprtnUIMapng"
        Protected Overrides ReadOnly Property StrKeyCol As String = "ScrID"
        Protected Overrides ReadOnly Property StrRowKeyCol As String = "ScrID"
        Protected Overrides ReadOnly Property StrSetCols As String() = {"ShowApprop", "WOAcct"}
        Protected Overrides ReadOnly Property StrDetTbl As String = "SAM_tBusnsOprtnUIMapngDtl"

        ''' <summary>
        ''' The mapping of the screen in the DataSet XML given (its SAM_tBusnsOprtnUIMapng ScrID):
        ''' one row an operation (ScrID, OprtnId, OprtnName, MnuId, ShowApprop, WOAcct) as table
        ''' SAM_tBusnsOprtnUIMapng, or "" when the screen has no mapping.
        ''' </summary>
        Public Function FuncSAM_sSelUIMapping(ByVal StrUnqId As String, ByVal StrXml As String) As String
            Dim StrScrId As String = objTDll.FnXMLToDS(StrXml).Tables("SAM_tBusnsOprtnUIMapng").Rows(0)("ScrID") & ""
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT m.""ScrID"", d.""OprtnId"", o.""OprtnName"", o.""MnuId"", m.""ShowApprop"", m.""WOAcct"" FROM ""SAM_tBusnsOprtnUIMapng"" m " &
                                                     "LEFT JOIN ""SAM_tBusnsOprtnUIMapngDtl"" d ON d.""ScrID"" = m.""ScrID"" LEFT JOIN ""SAM_tBusnsOprtnMst"" o ON o.""OprtnId"" = d.""OprtnId"" WHERE m.""ScrID"" = $1 ORDER BY d.""OprtnId""", StrScrId)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = "SAM_tBusnsOprtnUIMapng"
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>
        ''' Inserts the mapping of the screen XML with its operations, approved at once when the
        ''' screen's menu needs no approval. StrURec is not read. "-1", or "0" when the screen has one.
        ''' </summary>
        Public Function FuncSAM_sINSUIMapping(ByVal StrXml As String, ByVal StrURec As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = FnScrDS(StrXml, ColnEntVar)
            Return FnInOwnTxn(Function(StrUnqId) FnInsRecord(StrUnqId, ds, ColnEntVar))
        End Function

        ''' <summary>
        ''' The mapping's side of a save, by StrAction: "R" follows a rejection (a mapping never
        ''' approved is marked rejected); "A" applies the screen
        ''' XML's operations and approves them, keeping the old ones in the history when the menu
        ''' keeps history; "M" does the same when the menu needs no approval, else only marks the
        ''' mapping as changed. StrURec is not read. "-1" when the mapping was there, else "0".
        ''' </summary>
        Public Function FuncSAM_sUPDUIMapping(ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrAction As String, ByVal StrURec As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = FnScrDS(StrXml, ColnEntVar)
            Return FnInOwnTxn(Function(StrUnqId) FnUpdRecord(StrUnqId, ds, ColnEntVar, StrAction = "R", StrAction <> "A", StrAction = "A",
                                                             FnIsHistory(StrUnqId, "", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")) = "Y"))
        End Function

        ''' <summary>"1" and the mapping's SendToEdit, LstModBy and LstModDt when it exists, else "0".</summary>
        Public Function FnFetchRecStatus(ByVal StrUnqId As String, ByVal StrScrId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""SAM_tBusnsOprtnUIMapng""" & StrKey, StrScrId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The history entry of the HistPKID given, one row an operation, or a DataSet without tables when there is none.</summary>
        Public Function FuncSAM_sSelUIMapping_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As DataSet
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", ""ScrID"", unnest(string_to_array(coalesce(""Oprtns"", ''), '|')) AS ""OprtnId"", ""ShowApprop"", ""WOAcct"" FROM ""SAM_tBusnsOprtnUIMapng_H"" WHERE ""HistPKID""::text = $1", StrHistPKID)
            If ds.Tables(0).Rows.Count = 0 Then Return New DataSet
            ds.Tables(0).TableName = "SAM_tBusnsOprtnUIMapng"
            Return ds
        End Function

        ''' <summary>"-1" when the mapping may be deleted (it has never been approved), else "0".</summary>
        Public Function FnUIMappingSEChk(ByVal StrUnqId As String, ByVal StrScrId As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tBusnsOprtnUIMapng""" & StrKey & " AND ""Approve"" = 'N'", StrScrId)
            Return If(ds.Tables(0).Rows.Count > 0, "-1", "0")
        End Function

        ''' <summary>
        ''' Deletes the mapping with its operations and its pending changes (under the menu of the
        ''' screen XML). StrMnuScrId and StrMode are not read. "-1", or "0" and E001 when there was no mapping.
        ''' </summary>
        Public Function FnDelUIMapping(ByVal StrUnqId As String, ByVal StrMnuScrId As String, ByVal StrXml As String, ByVal StrMode As String, ByVal StrScrId As String, ByVal StrLang As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            FnScrDS(StrXml, ColnEntVar)
            objuna.FnDeleteUnAuth(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"), StrScrId, "")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnUIMapng""" & StrKey, StrScrId)
            If IntRows > 0 Then Return {"-1", ""}
            Return {"0", objXMLMsg.FuncAppendMessage("", "E001", "ERROR", objTDll.FNReadResource("E001", StrLang, "MSG"), "")}
        End Function

        ''' <summary>Keeps the mapping with its operations (as a list "B01|B02") in the history.</summary>
        Protected Overrides Sub FnHistory(ByVal StrUnqId As String, ByVal ObjKey As Object)
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnUIMapng_H"" SELECT nextval('""SAM_tBusnsOprtnUIMapng_H_HistPKID_seq""'), m.*, (SELECT string_agg(d.""OprtnId"", '|' ORDER BY d.""OprtnId"") " &
                                       "FROM ""SAM_tBusnsOprtnUIMapngDtl"" d WHERE d.""ScrID"" = m.""ScrID"") FROM ""SAM_tBusnsOprtnUIMapng"" m" & StrKey, ObjKey)
        End Sub

        ''' <summary>Runs the save FnSave on a connection and transaction of its own (a new key) and commits it: "-1" when it changed a row, else "0".</summary>
        Private Function FnInOwnTxn(ByVal FnSave As Func(Of String, Integer)) As String()
            Dim StrUnqId As String = Guid.NewGuid.ToString
            objtxn.FuncCreateConnection(StrUnqId, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Try
                objtxn.FuncBeginTransaction(StrUnqId)
                Dim IntRows As Integer = FnSave(StrUnqId)
                objtxn.FuncCommitTransaction(StrUnqId)
                Return {If(IntRows > 0, "-1", "0"), ""}
            Finally
                objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function

        ''' <summary>The operations of the Details_GrdXml rows (their OprtnId) replace the mapping's.</summary>
        Protected Overrides Sub FnAfterApply(ByVal StrUnqId As String, ByVal ds As DataSet)
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnUIMapng").Rows(0)
            Dim dsGrd As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("Details_GrdXml") & "")
            Dim StrIds() As String = If(dsGrd.Tables.Count = 0, {}, dsGrd.Tables(0).Rows.Cast(Of DataRow).Select(Function(drGrd) CStr(drGrd("OprtnId") & "")).Where(Function(StrId) StrId <> "").Distinct.ToArray)
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnUIMapngDtl""" & StrKey, dr("ScrID"))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnUIMapngDtl"" SELECT $1, unnest($2::varchar[])", dr("ScrID"), StrIds)
        End Sub
    End Class
End Namespace
