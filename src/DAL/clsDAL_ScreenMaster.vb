Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the screen master: the screens (SAM_tScrMst, keyed ScrID, which the screen
    ''' calls ScrId) and their history SAM_tScrMst_H. The saves take the screen XML with its entity
    ''' variables; the menu of the screen is its evMnuId.
    ''' </summary>
    Public Class clsDAL_ScreenMaster
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Const StrKey As String = " WHERE ""ScrID"" = $1"
        Private Const StrCols As String = """ScrID"" AS ""ScrId"", ""ScrName"", ""TblName"", ""SchTxt"", ""KeyFlds"", ""ApprvLvl"", ""BaseTbl"", ""PrdID"""

        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the screen of the screen XML: approved at once when the XML carries LstApprvdBy
        ''' (a menu with no approval), else awaiting approval. StrHist is not read. "-1" and the
        ''' message block with P006, or "0" and V027 when the screen exists.
        ''' </summary>
        Public Function FuncSAM_sInsScrMst(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrHist As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables("SAM_tScrMst").Rows(0)
            Dim StrApprvBy As String = If(dr.Table.Columns.Contains("LstApprvdBy"), dr("LstApprvdBy") & "", "")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tScrMst"" (""ScrID"", ""ScrName"", ""TblName"", ""SchTxt"", ""KeyFlds"", ""ApprvLvl"", ""BaseTbl"", ""PrdID"", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") " &
                                                               "VALUES ($1, $2, $3, $4, $5, $6, $7, $8, CASE WHEN $9 = '' THEN 'N' ELSE 'Y' END, $10, $11, $10, $11, NULLIF($9, ''), CASE WHEN $9 <> '' THEN $11 END) ON CONFLICT DO NOTHING",
                                                               dr("ScrId"), dr("ScrName"), dr("TblName"), dr("SchTxt"), dr("KeyFlds"), dr("ApprvLvl"), dr("BaseTbl"), dr("PrdID"), StrApprvBy,
                                                               objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            Dim StrCode As String = If(IntRows > 0, "P006", "V027")
            Return {If(IntRows > 0, "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Process", objTDll.FNReadResource(StrCode, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>
        ''' The screen's side of a save, by StrAppNdRej: "R" follows a rejection (a screen never
        ''' approved is marked rejected); "N" (approval) applies
        ''' the screen XML and approves it, keeping the old screen in the history when the menu keeps
        ''' history; "Y" (modify) applies it the same way when the menu needs no approval, else only
        ''' marks the screen as changed. StrHist is not read. "-1" when the screen was there, else "0".
        ''' </summary>
        Public Function FuncSAM_sUpdScrMst(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrAppNdRej As String, ByVal StrHist As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables("SAM_tScrMst").Rows(0)
            Dim StrScrMnu As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim StrUsr As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim IntRows As Integer
            If StrAppNdRej = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tScrMst"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, dr("ScrId"))
            ElseIf StrAppNdRej = "Y" AndAlso objuna.FnChkApprv(StrUnqId, StrScrMnu)(0) <> "0" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tScrMst"" SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, dr("ScrId"), StrUsr, StrDt)
            Else
                If FnIsHistory(StrUnqId, "", StrScrMnu) = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tScrMst_H"" SELECT nextval('""SAM_tScrMst_H_HistPKID_seq""'), * FROM ""SAM_tScrMst""" & StrKey, dr("ScrId"))
                End If
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tScrMst"" SET ""ScrName"" = $2, ""TblName"" = $3, ""SchTxt"" = $4, ""KeyFlds"" = $5, ""ApprvLvl"" = $6, ""BaseTbl"" = $7, ""PrdID"" = $8, ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', " &
                                                     """LstModBy"" = CASE WHEN $9 = 'N' THEN ""LstModBy"" ELSE $10 END, ""LstModDt"" = CASE WHEN $9 = 'N' THEN ""LstModDt"" ELSE $11 END, ""LstApprvdBy"" = CASE WHEN $9 = 'N' THEN $10 ELSE 'AUTO' END, ""LstApprvdDt"" = $11" & StrKey,
                                                     dr("ScrId"), dr("ScrName"), dr("TblName"), dr("SchTxt"), dr("KeyFlds"), dr("ApprvLvl"), dr("BaseTbl"), dr("PrdID"), StrAppNdRej, StrUsr, StrDt)
            End If
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the screen's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetScreenStatus(ByVal StrUnqId As String, ByVal StrScrId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM ""SAM_tScrMst""" & StrKey, StrScrId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The screen's fields as table SAM_tScrMst, or "" when there is no such screen.</summary>
        Public Function FuncSAM_sSelScrMstDet(ByVal StrUnqId As String, ByVal StrScrId As String) As String
            Return FnScrXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & " FROM ""SAM_tScrMst""" & StrKey, StrScrId))
        End Function

        ''' <summary>The screen's fields with its approval state and audit columns, or "" when there is no such screen.</summary>
        Public Function FuncSAM_sSelScrMstDetView(ByVal StrUnqId As String, ByVal StrScrId As String) As String
            Return FnScrXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & ", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"" FROM ""SAM_tScrMst""" & StrKey, StrScrId))
        End Function

        ''' <summary>The history entry of the HistPKID given as table SAM_tScrMst (no row when there is none).</summary>
        Public Function FuncSAM_sSelScreen_H(ByVal StrUnqId As String, ByVal StrHistPKID As String) As DataSet
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & ", ""Approve"", ""LstModBy"", ""LstApprvdBy"" FROM ""SAM_tScrMst_H"" WHERE ""HistPKID""::text = $1", StrHistPKID)
            ds.DataSetName = "DETAIL"
            ds.Tables(0).TableName = "SAM_tScrMst"
            Return ds
        End Function

        ''' <summary>Deletes the screen with its fields.</summary>
        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrScrId As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tScrFldMst""" & StrKey, StrScrId)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tScrMst""" & StrKey, StrScrId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Private Function FnScrXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = "SAM_tScrMst"
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
