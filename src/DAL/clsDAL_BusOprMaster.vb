Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business operations master: the operations (SAM_tBusnsOprtnMst, keyed
    ''' OprtnId, with the history SAM_tBusnsOprtnMst_H), their heads (SAM_tBusnsOprtnDetls) and
    ''' settlement options (SAM_tBusnsSetlmntOptns). The screen sends the heads as rows (HeadName,
    ''' OptnID, SeqNo) in TBLCONTROL's OperationDetails_GrdXml and the options as rows (SNo,
    ''' SetlmntType, SetlmntDesc) in its SettlementDetails_GrdXml. The saves take the screen XML with
    ''' its entity variables; the menu of the screen is its evMnuId.
    ''' </summary>
    Public Class clsDAL_BusOprMaster
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Const StrKey As String = " WHERE ""OprtnId"" = $1"

        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the operation of the screen XML with its heads and settlement options, approved
        ''' at once when the screen's menu needs no approval. StrHist is not read. "-1", or "0" when
        ''' the operation exists.
        ''' </summary>
        Public Function FuncSAM_sBusMaster_Ins(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrHist As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = FnScrDS(StrXml, ColnEntVar)
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnMst").Rows(0)
            Dim StrApprv As String = If(objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0", "Y", "N")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnMst"" (""OprtnId"", ""OprtnName"", ""PrdId"", ""OprtnTypeID"", ""OprtnType"", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") " &
                                                               "VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $7, $8, CASE WHEN $6 = 'Y' THEN 'AUTO' END, CASE WHEN $6 = 'Y' THEN $8 END) ON CONFLICT DO NOTHING",
                                                               dr("OprtnId"), dr("OprtnName"), dr("PrdId"), dr("OprtnTypeID"), dr("OprtnType"), StrApprv,
                                                               objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            If IntRows > 0 Then FnSetGrids(StrUnqId, ds)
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
            Dim ds As DataSet = FnScrDS(StrXml, ColnEntVar)
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnMst").Rows(0)
            Dim StrUsr As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim IntRows As Integer
            If StrEdit = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBusnsOprtnMst"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, dr("OprtnId"))
            ElseIf StrEdit = "Y" AndAlso objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) <> "0" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBusnsOprtnMst"" SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, dr("OprtnId"), StrUsr, StrDt)
            Else
                If StrHist = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnMst_H"" SELECT nextval('""SAM_tBusnsOprtnMst_H_HistPKID_seq""'), * FROM ""SAM_tBusnsOprtnMst""" & StrKey, dr("OprtnId"))
                End If
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBusnsOprtnMst"" SET ""OprtnName"" = $2, ""PrdId"" = $3, ""OprtnTypeID"" = $4, ""OprtnType"" = $5, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', " &
                                                     """LstModBy"" = CASE WHEN $6 = 'N' THEN ""LstModBy"" ELSE $7 END, ""LstModDt"" = CASE WHEN $6 = 'N' THEN ""LstModDt"" ELSE $8 END, ""LstApprvdBy"" = CASE WHEN $6 = 'N' THEN $7 ELSE 'AUTO' END, ""LstApprvdDt"" = $8" & StrKey,
                                                     dr("OprtnId"), dr("OprtnName"), dr("PrdId"), dr("OprtnTypeID"), dr("OprtnType"), StrEdit, StrUsr, StrDt)
                If IntRows > 0 Then FnSetGrids(StrUnqId, ds)
            End If
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the operation's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetOprStatus(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM ""SAM_tBusnsOprtnMst""" & StrKey, StrOprtnId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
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

        ''' <summary>Deletes the operation with its heads and settlement options.</summary>
        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnDetls""" & StrKey, StrOprtnId)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnMst""" & StrKey, StrOprtnId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Private Function FnScrDS(ByVal StrXml As String, ByRef ColnEntVar() As Collection) As DataSet
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Return ds
        End Function

        Private Function FnCol(ByVal dr As DataRow, ByVal StrCol As String) As Object
            Return If(dr.Table.Columns.Contains(StrCol), dr(StrCol), Nothing)
        End Function

        ''' <summary>The heads and settlement options of the two grids replace the operation's.</summary>
        Private Sub FnSetGrids(ByVal StrUnqId As String, ByVal ds As DataSet)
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
