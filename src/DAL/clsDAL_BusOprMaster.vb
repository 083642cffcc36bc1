Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business operations master: the operations (SAM_tBusnsOprtnMst, keyed
    ''' OprtnId, with the history SAM_tBusnsOprtnMst_H), their heads (SAM_tBusnsOprtnDetls) and
    ''' settlement options (SAM_tBusnsSetlmntOptns). The screen sends the heads as rows (HeadName,
    ''' OptnID, SeqNo) in TBLCONTROL's OperationDetails_GrdXml and the options as rows (SNo,
    ''' SetlmntType, SetlmntDesc) in its SettlementDetails_GrdXml. The saves take the screen XML with
    ''' its entity variables; the menu of the screen is its evMnuId. The save steps are the screen
    ''' master's (clsDAL_ScreenMaster); the grids are written after an applied save.
    ''' </summary>
    Public Class clsDAL_BusOprMaster
        Inherits clsDAL_ScreenMaster

        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tBusnsOprtnMst"
        Protected Overrides ReadOnly Property StrKeyCol As String = "OprtnId"
        Protected Overrides ReadOnly Property StrRowKeyCol As String = "OprtnId"
        Protected Overrides ReadOnly Property StrSetCols As String() = {"OprtnName", "PrdId", "OprtnTypeID", "OprtnType"}
        Protected Overrides ReadOnly Property StrDetTbl As String = "SAM_tBusnsOprtnDetls"

        ''' <summary>
        ''' Inserts the operation of the screen XML with its heads and settlement options, approved
        ''' at once when the screen's menu needs no approval. StrHist is not read. "-1", or "0" when
        ''' the operation exists.
        ''' </summary>
        Public Function FuncSAM_sBusMaster_Ins(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrHist As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim IntRows As Integer = FnInsRecord(StrUnqId, FnScrDS(StrXml, ColnEntVar), ColnEntVar)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The operation's side of a save, by StrEdit: "R" follows a rejection (an operation never
        ''' approved is marked rejected); "N" (approval) applies the screen XML with its grids and
        ''' approves it; "Y" (modify) does the same when the menu needs no approval, else only marks
        ''' the operation as changed. An applied change keeps the old row in the history when StrHist
        ''' is "Y". "-1" when the operation was there, else "0".
        ''' </summary>
        Public Function FuncSAM_sBusMaster_Upd(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrEdit As String, ByVal StrHist As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim IntRows As Integer = FnUpdRecord(StrUnqId, FnScrDS(StrXml, ColnEntVar), ColnEntVar, StrEdit = "R", StrEdit = "Y", StrEdit = "N", StrHist = "Y")
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the operation's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetOprStatus(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Return FuncGetScreenStatus(StrUnqId, StrOprtnId)
        End Function

        ''' <summary>
        ''' The operation as three tables, SAM_tBusnsOprtnMst, SAM_tBusnsOprtnDetls (its heads in
        ''' option order) and SAM_tBusnsSetlmntOptns, empty when there is no such operation. StrPrdId
        ''' is not read.
        ''' </summary>
        Public Function FuncSAM_sSelBODetl(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrPrdId As String) As String
            Dim StrTbls() As String = {"SAM_tBusnsOprtnMst", "SAM_tBusnsOprtnDetls", "SAM_tBusnsSetlmntOptns"}
            Dim StrSqls() As String = {"SELECT ""OprtnId"", ""OprtnName"", ""OprtnTypeID"", ""OprtnType"", ""PrdId"" AS ""PrdID"", ""MnuId"", ""Approve"" FROM ""SAM_tBusnsOprtnMst""" & StrKey,
                                       "SELECT ""OprtnId"", ""HeadName"", ""OptnID"", ""SeqNo"" FROM ""SAM_tBusnsOprtnDetls""" & StrKey & " ORDER BY ""OptnID"", ""HeadName""",
                                       "SELECT ""OprtnId"", ""SNo"", ""SetlmntType"", ""SetlmntDesc"" FROM ""SAM_tBusnsSetlmntOptns""" & StrKey & " ORDER BY ""SNo"""}
            Dim ds As New DataSet
            For IntI As Integer = 0 To StrTbls.Length - 1
                Dim dt As DataTable = objtxn.FuncExecuteDS(StrUnqId, StrSqls(IntI), StrOprtnId).Tables(0).Copy
                dt.TableName = StrTbls(IntI)
                ds.Tables.Add(dt)
            Next
            Return objTDll.FnDSToXML(ds)
        End Function

        Private Function FnCol(ByVal dr As DataRow, ByVal StrCol As String) As Object
            Return If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)
        End Function

        ''' <summary>The heads and settlement options of the two grids replace the operation's.</summary>
        Protected Overrides Sub FnAfterApply(ByVal StrUnqId As String, ByVal ds As DataSet)
            Dim ObjOprtnId As Object = ds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnId")
            Dim drCtl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnDetls""" & StrKey, ObjOprtnId)
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsSetlmntOptns""" & StrKey, ObjOprtnId)
            Dim dsGrd As DataSet = objTDll.FnXMLToDS(drCtl("OperationDetails_GrdXml") & "")
            If dsGrd.Tables.Count > 0 Then
                For Each drGrd As DataRow In dsGrd.Tables(0).Rows
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnDetls"" (""OprtnId"", ""HeadName"", ""OptnID"", ""SeqNo"") VALUES ($1, $2, $3, $4)", ObjOprtnId, drGrd("HeadName"), FnCol(drGrd, "OptnID"), FnCol(drGrd, "SeqNo"))
                Next
            End If
            dsGrd = objTDll.FnXMLToDS(drCtl("SettlementDetails_GrdXml") & "")
            If dsGrd.Tables.Count > 0 Then
                For Each drGrd As DataRow In dsGrd.Tables(0).Rows
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsSetlmntOptns"" (""OprtnId"", ""SNo"", ""SetlmntType"", ""SetlmntDesc"") VALUES ($1, $2, $3, $4)", ObjOprtnId, drGrd("SNo"), FnCol(drGrd, "SetlmntType"), FnCol(drGrd, "SetlmntDesc"))
                Next
            End If
        End Sub
    End Class
End Namespace
