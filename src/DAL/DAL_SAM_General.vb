Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace DAL_SAM_General
    ''' <summary>
    ''' Data access of the general codes screen: the codes (SAM_tGeneral, one row a Code) and their
    ''' items (SAM_tGeneralDet, the ITEMDET rows of the screen's TBLCONTROL.GridDetails_GrdXml).
    ''' The screen adds its approval and audit columns to the first table of the XML it sends,
    ''' whichever that is; the code's own columns come from its SAM_tGeneral row. The instrument
    ''' look-ups read the branches, the business operations and the BRS tables.
    ''' </summary>
    Public Class DAL_SAM_General
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New clsXMLMessage
        Private Shared ReadOnly StrRecCols() As String = {"DCode", "BrID", "BRDID"}
        Private Shared ReadOnly StrFlagCols() As String = {"Approve", "Reject", "SendToEdit", "LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt"}

        ''' <summary>
        ''' Stores the new code with its items: "-1" and the message block with P006, or "0" with
        ''' V023 when the code is taken.
        ''' </summary>
        Public Function FnSAM_sGeneral_Ins(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim drRec As DataRow = ds.Tables("SAM_tGeneral").Rows(0)
            Dim StrLang As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            If FnCodeRow(StrUnqId, drRec("Code") & "").Rows.Count > 0 Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", clsXMLMessage.FnAssgnMsgParam("Code", objTDll.FNReadResource("V023", StrLang, "MSG")), "")}
            End If
            Dim lstCols As New List(Of String)({"Code"})
            Dim lstValues As New List(Of Object)({drRec("Code") & ""})
            FnAddCols(lstCols, lstValues, drRec, StrRecCols)
            FnAddCols(lstCols, lstValues, ds.Tables(0).Rows(0), StrFlagCols.Concat({"CrtdBy", "CrtdDt"}))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tGeneral"" (""" & String.Join(""", """, lstCols) & """) VALUES (" & String.Join(", ", lstCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ")", lstValues.ToArray)
            FnSetItems(StrUnqId, drRec("Code") & "", ds)
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"), "")}
        End Function

        ''' <summary>
        ''' Writes a save to the stored code: the code's columns and the approval and modification
        ''' columns the XML carries, and its items when the grid is sent. "A" also stamps evUsrId
        ''' as the approver; "D" marks the code deleted (IsActive "N") and leaves its items. "-1"
        ''' and a message block (P001 for "MC"), or "0" with E001 when the code is not stored.
        ''' </summary>
        Public Function FnSAM_sGeneral_UPD(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim drRec As DataRow = ds.Tables("SAM_tGeneral").Rows(0)
            Dim StrTag As String = objTDll.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim StrLang As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim lstCols As New List(Of String)
            Dim lstValues As New List(Of Object)({drRec("Code") & ""})
            FnAddCols(lstCols, lstValues, drRec, StrRecCols)
            FnAddCols(lstCols, lstValues, ds.Tables(0).Rows(0), StrFlagCols.Where(Function(StrCol) StrTag <> "A" OrElse Not StrCol.StartsWith("LstApprvd")))
            If StrTag = "A" Then
                lstCols.AddRange({"LstApprvdBy", "LstApprvdDt"})
                lstValues.AddRange({objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId"), objTDll.FnRtnEntColValue(ColnEntVar, "evDateTime")})
            End If
            Dim StrSet As String = String.Join(", ", lstCols.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 2)))
            If StrTag = "D" Then StrSet &= If(StrSet = "", "", ", ") & """IsActive"" = 'N'"
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tGeneral"" SET " & StrSet & " WHERE ""Code"" = $1", lstValues.ToArray)
            If IntRows = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", StrLang, "MSG"), "")}
            If StrTag <> "D" Then FnSetItems(StrUnqId, drRec("Code") & "", ds)
            If StrTag = "MC" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTDll.FNReadResource("P001", StrLang, "MSG"), "")
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>
        ''' The items of a code that is not deleted, approved when the operation is "V": "-1" and
        ''' the items in DataSet XML (no rows when the code has none), or "0" when there is no such
        ''' code.
        ''' </summary>
        Public Function FnSELSAMgeneral(ByVal StrUnqId As String, ByVal StrOprtn As String, ByVal StrMnuId As String, ByVal StrCode As String, ByVal StrExtVal As String) As String()
            Dim dtCode As DataTable = FnCodeRow(StrUnqId, StrCode)
            If dtCode.Rows.Count = 0 OrElse dtCode.Rows(0)("IsActive") & "" <> "Y" OrElse (StrOprtn = "V" AndAlso dtCode.Rows(0)("Approve") & "" <> "Y") Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ItemCode"", ""ItemDesc"" FROM ""SAM_tGeneralDet"" WHERE ""Code"" = $1 ORDER BY ""ItemCode""", StrCode))}
        End Function

        ''' <summary>"-1" and the code's SendToEdit, LstModBy and LstModDt when it is stored, else "0".</summary>
        Public Function Func_SAM_sGeneralStat(ByVal StrUnqId As String, ByVal StrCode As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""SAM_tGeneral"" WHERE ""Code"" = $1", StrCode & "")
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" when the code is stored and was never approved, else "0".</summary>
        Public Function FnCodeApprvdChk(ByVal StrUnqId As String, ByVal StrCode As String) As String
            Dim dtCode As DataTable = FnCodeRow(StrUnqId, StrCode)
            Return If(dtCode.Rows.Count > 0 AndAlso dtCode.Rows(0)("Approve") & "" <> "Y", "-1", "0")
        End Function

        ''' <summary>"-1" when the branch's code of that number has a change awaiting approval, else "0".</summary>
        Public Function FnAcctEntSendToEditChk(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrBRDID As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Code"" FROM ""SAM_tGeneral"" WHERE ""BrID"" = $1 AND ""BRDID"" = $2 AND ""SendToEdit"" = 'Y'", StrBrId & "", StrBRDID & "")
            Return If(ds.Tables(0).Rows.Count > 0, "-1", "0")
        End Function

        ''' <summary>
        ''' The branch's name, the operation's name and the name of the account's customer for the
        ''' instrument link. This and FnBRS_sRecEntryDetls run on a connection of their own when the
        ''' key has none.
        ''' </summary>
        Public Function FnBRS_sGetOprCusName(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrOprtnId As String, ByVal StrAcctId As String) As DataSet
            Return FnOwnConnDS(StrUnqId, "SELECT b.""BrName"", o.""OprtnName"", l.""CusName"" FROM ""BRS_tInstrAcctLink"" l JOIN ""SAM_tBrMst"" b ON b.""BrId"" = l.""BrID"" JOIN ""SAM_tBusnsOprtnMst"" o ON o.""OprtnId"" = l.""OprtnID"" " &
                                       "WHERE l.""BrID"" = $1 AND l.""OprtnID"" = $2 AND l.""AcctID"" = $3", StrBrId & "", StrOprtnId & "", StrAcctId & "")
        End Function

        ''' <summary>The branch's name and the product, account and drawee bank names of the bills receivable entry.</summary>
        Public Function FnBRS_sRecEntryDetls(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrAcctId As String, ByVal StrDrawnBnk As String) As DataSet
            Return FnOwnConnDS(StrUnqId, "SELECT b.""BrName"", r.""BRSPrdDesc"", r.""BRSAcctName"", r.""BankName"" FROM ""BRS_tBillsReceivDet"" r JOIN ""SAM_tBrMst"" b ON b.""BrId"" = r.""BrID"" " &
                                       "WHERE r.""BrID"" = $1 AND r.""BRSPrdId"" = $2 AND r.""BRSAcctID"" = $3 AND r.""DrawnBnk"" = $4", StrBrId & "", StrPrdId & "", StrAcctId & "", StrDrawnBnk & "")
        End Function

        Private Function FnOwnConnDS(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As DataSet
            Dim BlnOwnConn As Boolean = objtxn.FuncCreateConnection(StrUnqId, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Try
                Return objtxn.FuncExecuteDS(StrUnqId, StrSql, ObjValues)
            Finally
                If BlnOwnConn Then objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function

        Private Function FnCodeRow(ByVal StrUnqId As String, ByVal StrCode As String) As DataTable
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Approve"", ""IsActive"" FROM ""SAM_tGeneral"" WHERE ""Code"" = $1", StrCode & "").Tables(0)
        End Function

        ''' <summary>Adds the columns of the list that the row carries (any case), with their values.</summary>
        Friend Shared Sub FnAddCols(ByVal lstCols As List(Of String), ByVal lstValues As List(Of Object), ByVal dr As DataRow, ByVal StrCols As IEnumerable(Of String))
            For Each StrCol As String In StrCols.Where(Function(StrC) dr.Table.Columns.Contains(StrC))
                lstCols.Add(StrCol)
                lstValues.Add(If(IsDBNull(dr(StrCol)), Nothing, CStr(dr(StrCol))))
            Next
        End Sub

        ''' <summary>Replaces the code's items by the grid rows of TBLCONTROL.GridDetails_GrdXml (rows marked "D" left out) when the grid is sent.</summary>
        Private Sub FnSetItems(ByVal StrUnqId As String, ByVal StrCode As String, ByVal ds As DataSet)
            If Not ds.Tables.Contains("TBLCONTROL") OrElse Not ds.Tables("TBLCONTROL").Columns.Contains("GridDetails_GrdXml") Then Exit Sub
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GridDetails_GrdXml") & "")
            If dsGrid.Tables.Count = 0 Then Exit Sub
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tGeneralDet"" WHERE ""Code"" = $1", StrCode)
            Dim dt As DataTable = dsGrid.Tables(0)
            For Each dr As DataRow In dt.Rows
                If dt.Columns.Contains("grdrecstatus") AndAlso dr("grdrecstatus") & "" = "D" Then Continue For
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tGeneralDet"" (""Code"", ""ItemCode"", ""ItemDesc"") VALUES ($1, $2, $3)", StrCode, dr("ItemCode") & "", If(dt.Columns.Contains("ItemDesc"), dr("ItemDesc") & "", Nothing))
            Next
        End Sub

        Public Property ScrXmlSchema As String

        Public Property ScrXmlCaption As String
    End Class
End Namespace
