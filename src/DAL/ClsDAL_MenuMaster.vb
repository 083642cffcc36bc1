Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the menu screen: the menus (SAM_tMenu, keyed MnuId, with their history
    ''' SAM_tMenu_H) and the operations each offers (SAM_tMnuOprtn, named in SAM_tOprtnMst). The
    ''' screen shows a menu's operations as New_AssignValueAvailable and the others it could offer
    ''' as New_AssignValueApplicable, each a list "N~New|M~Modify"; only the ids before "~" are read.
    ''' </summary>
    Public Class ClsDAL_MenuMaster
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Const StrKey As String = " WHERE ""MnuId"" = $1"
        Private Const StrOprtns As String = "(SELECT string_agg(o.""OprtnId"" || '~' || o.""OprtnName"", '|' ORDER BY o.""OprtnId"") FROM ""SAM_tOprtnMst"" o WHERE {0} EXISTS (SELECT 1 FROM ""SAM_tMnuOprtn"" mo WHERE mo.""OprtnId"" = o.""OprtnId"" AND mo.""MnuId"" = m.""MnuId""))"
        Private Const StrCols As String = """MnuId"", ""MnuName"", ""HLevel"", ""MnuType"", ""ScrId"", ""ProgramName"", ""HelpPath"", ""MenuSlNo"", ""Acronym"", ""BrId"", ""ApprvLvls"", ""IsHistory"""

        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' Inserts the menu of the screen XML with its operations, approved at once when the menu
        ''' of the screen (evMnuId) needs no approval. ApprvLvls and IsHistory are taken when the
        ''' screen sends them (else 0 and "N"); StrIsLast is not read. "-1", or "0" when the menu
        ''' exists; element 1 is the screen XML.
        ''' </summary>
        Public Function FuncInsertMenu(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrIsLast As String, ByVal StrAllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim StrApprv As String = If(objuna.FnChkApprv(StrUnqId, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0", "Y", "N")
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tMenu"" (" & StrCols & ", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"", ""LstApprvdBy"", ""LstApprvdDt"") VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11::integer, $12, $13, $14, $15, $14, $15, NULLIF($16, ''), NULLIF($17, '')) ON CONFLICT DO NOTHING",
                                                               FnMenuValues(dr).Concat({StrApprv, objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId"), objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt"),
                                                               If(dr.Table.Columns.Contains("LstApprvdBy"), dr("LstApprvdBy") & "", ""), If(dr.Table.Columns.Contains("LstApprvdDt"), dr("LstApprvdDt") & "", "")}).ToArray)
            If IntRows > 0 Then FnSetOprtns(StrUnqId, dr)
            Return {If(IntRows > 0, "-1", "0"), objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)}
        End Function

        ''' <summary>
        ''' The menu's side of a save. StrTempNo "Y" (approval) or a modify on a menu that needs no
        ''' approval applies the screen XML, operations included, and approves it, keeping the old
        ''' menu in the history when the screen's menu keeps history; a modify awaiting approval
        ''' (StrQueueNo "Y") only marks the menu as changed. "-1" when the menu was there, else "0".
        ''' </summary>
        Public Function FuncUpdateMenu(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrAllowOverride As String, ByVal StrQueueNo As String, ByVal StrTempNo As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim StrScrMnu As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim StrUsr As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim IntRows As Integer
            If StrTempNo <> "Y" AndAlso objuna.FnChkApprv(StrUnqId, StrScrMnu)(0) <> "0" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tMenu"" SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3" & StrKey, dr("MnuId"), StrUsr, StrDt)
                Return {If(IntRows > 0, "-1", "0"), ""}
            End If
            If FnIsHistory(StrUnqId, "", StrScrMnu) = "Y" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tMenu_H"" SELECT nextval('""SAM_tMenu_H_HistPKID_seq""'), m.*, " & String.Format(StrOprtns, "") & " FROM ""SAM_tMenu"" m" & StrKey, dr("MnuId"))
            End If
            Dim StrMaker As String = If(dr.Table.Columns.Contains("CrtdBy"), dr("CrtdBy") & "", StrUsr)
            IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tMenu"" SET ""MnuName"" = $2, ""HLevel"" = $3, ""MnuType"" = $4, ""ScrId"" = $5, ""ProgramName"" = $6, ""HelpPath"" = $7, ""MenuSlNo"" = $8, ""Acronym"" = $9, ""BrId"" = $10, ""ApprvLvls"" = $11::integer, ""IsHistory"" = $12, " &
                                                 """Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstModBy"" = $13, ""LstApprvdBy"" = $14, ""LstApprvdDt"" = $15" & StrKey,
                                                 FnMenuValues(dr).Concat({StrMaker, If(StrTempNo = "Y", StrUsr, "AUTO"), StrDt}).ToArray)
            If IntRows > 0 Then FnSetOprtns(StrUnqId, dr)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The menu's side of a rejection (the framework drops the pending change): a menu never
        ''' approved is marked rejected, and none is left marked as changed.
        ''' </summary>
        Public Function FuncRejectMenu(ByVal StrUnqId As String, ByVal StrMnuId As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tMenu"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N'" & StrKey, StrMnuId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the menu's SendToEdit, LstModBy, LstModDt, Approve and MnuType when it exists, else "0".</summary>
        Public Function FuncGetMenuStatus(ByVal StrUnqId As String, ByVal StrMnuId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"", ""MnuType"" FROM ""SAM_tMenu""" & StrKey, StrMnuId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>The menu with its operations as table SAM_tMenu, or "" when there is none.</summary>
        Public Function FuncSelectMenu(ByVal StrUnqId As String, ByVal StrMnuId As String) As String
            Return FnMenuXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT " & StrCols & ", " & String.Format(StrOprtns, "") & " AS ""New_AssignValueAvailable"", " & String.Format(StrOprtns, "NOT") & " AS ""New_AssignValueApplicable"", '' AS ""HDU_PK_ID"" FROM ""SAM_tMenu"" m" & StrKey, StrMnuId))
        End Function

        ''' <summary>The history entry of the HistPKID given, as table SAM_tMenu, or "" when there is none.</summary>
        Public Function FuncSelectMenuHistory(ByVal StrUnqId As String, ByVal StrHistPKID As String) As String
            Return FnMenuXml(objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HistPKID"", " & StrCols & ", ""Approve"", ""LstModBy"", ""LstApprvdBy"", ""Oprtns"" AS ""New_AssignValueAvailable"" FROM ""SAM_tMenu_H"" WHERE ""HistPKID""::text = $1", StrHistPKID))
        End Function

        ''' <summary>
        ''' The operations a menu of the screen XML (DataSet XML) could still offer: every operation
        ''' not in its New_AssignValueAvailable list. Runs on a connection of its own.
        ''' </summary>
        Public Function FuncSelectMenuOperations(ByVal StrXml As String) As String
            Dim dt As DataTable = objTDll.FnXMLToDS(StrXml).Tables(0)
            Dim StrAvail As String = If(dt.Columns.Contains("New_AssignValueAvailable"), dt.Rows(0)("New_AssignValueAvailable") & "", "")
            Dim StrUnqId As String = Guid.NewGuid.ToString
            objtxn.FuncCreateConnection(StrUnqId, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
            Try
                Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT string_agg(""OprtnId"" || '~' || ""OprtnName"", '|' ORDER BY ""OprtnId"") FROM ""SAM_tOprtnMst"" WHERE NOT ""OprtnId"" = ANY ($1)", New Object() {FnOprtnIds(StrAvail)})
                Return ds.Tables(0).Rows(0)(0) & ""
            Finally
                objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function

        ''' <summary>Deletes the menu and its operations.</summary>
        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrMnuId As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tMnuOprtn""" & StrKey, StrMnuId)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tMenu""" & StrKey, StrMnuId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The ids of a list "N~New|M~Modify": {"N", "M"}.</summary>
        Private Function FnOprtnIds(ByVal StrList As String) As String()
            Return StrList.Split("|"c).Select(Function(StrItem) StrItem.Split("~"c)(0).Trim).Where(Function(StrId) StrId <> "").ToArray
        End Function

        ''' <summary>The values of StrCols from the screen row; ApprvLvls 0 and IsHistory "N" when it has none.</summary>
        Private Function FnMenuValues(ByVal dr As DataRow) As Object()
            Dim StrLvls As String = If(dr.Table.Columns.Contains("ApprvLvls"), dr("ApprvLvls") & "", "")
            Dim StrHist As String = If(dr.Table.Columns.Contains("IsHistory"), dr("IsHistory") & "", "")
            Return {dr("MnuId"), dr("MnuName"), dr("HLevel") & "", If(dr("MnuType") & "" = "", "S", dr("MnuType")), dr("ScrId"), dr("ProgramName"), dr("HelpPath"), dr("MenuSlNo"), dr("Acronym"), dr("BrId"),
                    If(StrLvls = "", "0", StrLvls), If(StrHist = "", "N", StrHist)}
        End Function

        Private Sub FnSetOprtns(ByVal StrUnqId As String, ByVal dr As DataRow)
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tMnuOprtn""" & StrKey, dr("MnuId"))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tMnuOprtn"" SELECT $1, unnest($2::varchar[])", dr("MnuId"), FnOprtnIds(dr("New_AssignValueAvailable") & ""))
        End Sub

        Private Function FnMenuXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = "SAM_tMenu"
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
