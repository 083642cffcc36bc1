Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.SAM.DAL.clsDAL_BranchEntity
''' <summary>
''' Data access of the bank start-up screen: the bank (SAM_tBanksysInit), what the screen keeps of
''' it beyond that with its approval state (SAM_tBanksysInitDetl, by BnkName), its history
''' (SAM_tBanksysInit_H) and its first branch (SAM_tBrMst).
''' </summary>
Public Class DAL_BanksysInit
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage
    Private Shared ReadOnly StrBnkCols() As String = {"BnkName", "BussDt", "PrdDescr", "VerNo", "RevisionNo", "BnkCurr", "CmpName", "CurrRndFormat", "IsDenmReq"}
    Private Shared ReadOnly StrDetlCols() As String = {"BankLogo", "EnableNewAcctId", "AcctBridLength", "AcctPridLength", "AcctSeqidLength", "AcctSeqidGenSP", "IsDDAutoGen"}
    Private Shared ReadOnly StrHistCols() As String = StrDetlCols.Concat({"FirstBrId", "Approve", "LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt"}).ToArray

    ''' <summary>
    ''' The bank's side of a save of row 0 of SAM_tBanksysInit, by StrMode. "NC"/"GC": stores a new
    ''' bank and the first branch of the SAM_tBrMst row, approved ("Y") or awaiting approval ("N")
    ''' as StrApprove says: "-1" and the message block with P006, or "0" with V023 when the bank or
    ''' branch is already stored. "MC": marks the stored bank as changed by evUsrId. "A": keeps the
    ''' bank in the history, then applies the row as approved by evUsrId, with its first branch.
    ''' "MC" and "A" answer "-1" when the bank is stored, else "0".
    ''' </summary>
    Public Function FuncSAM_sBranchInsert(ByVal StrXml As String, ByVal StrApprove As String, ByVal StrUnqId As String, ByVal StrMode As String, ByVal AllowOverride As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
        Dim dr As DataRow = ds.Tables("SAM_tBanksysInit").Rows(0)
        Dim StrUsr As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId")
        Dim StrDt As String = objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt")
        Dim StrLang As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim ObjBnk() As Object = StrBnkCols.Select(Function(StrCol) FnVal(dr, StrCol)).ToArray
        Dim ObjDetl() As Object = StrDetlCols.Select(Function(StrCol) FnVal(dr, StrCol)).ToArray
        Dim IntRows As Integer
        Select Case StrMode
            Case "MC"
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBanksysInitDetl"" (""BnkName"", ""SendToEdit"", ""LstModBy"", ""LstModDt"") SELECT ""BnkName"", 'Y', $2, $3 FROM ""SAM_tBanksysInit"" WHERE ""BnkName"" = $1 " &
                                                     "ON CONFLICT (""BnkName"") DO UPDATE SET ""SendToEdit"" = 'Y', ""LstModBy"" = $2, ""LstModDt"" = $3", dr("BnkName") & "", StrUsr, StrDt)
                Return {If(IntRows > 0, "-1", "0"), ""}
            Case "A"
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBanksysInit_H"" (""" & String.Join(""", """, StrBnkCols.Concat(StrHistCols)) & """) SELECT b.""" & String.Join(""", b.""", StrBnkCols) & """, d.""" & String.Join(""", d.""", StrHistCols) & """ FROM ""SAM_tBanksysInit"" b LEFT JOIN ""SAM_tBanksysInitDetl"" d USING (""BnkName"") WHERE ""BnkName"" = $1", dr("BnkName") & "")
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBanksysInit"" SET " & String.Join(", ", StrBnkCols.Skip(1).Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 2))) & " WHERE ""BnkName"" = $1", ObjBnk)
                If IntRows = 0 Then Return {"0", ""}
                FnSetDetl(StrUnqId, ObjBnk(0), ObjDetl, "Y", Nothing, Nothing, StrUsr, StrDt, FnFirstBr(ds))
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBrMst"" SET ""Approve"" = 'Y', ""LstApprvdBy"" = $2, ""LstApprvdDt"" = $3 WHERE ""BrId"" = (SELECT ""FirstBrId"" FROM ""SAM_tBanksysInitDetl"" WHERE ""BnkName"" = $1)", dr("BnkName") & "", StrUsr, StrDt)
                Return {"-1", ""}
        End Select
        Dim StrBrId As String = FnFirstBr(ds)
        If objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BnkName"" FROM ""SAM_tBanksysInit"" WHERE ""BnkName"" = $1", dr("BnkName") & "").Tables(0).Rows.Count > 0 Then Return {"0", FnMsg(StrErrMsg, "V023", "BnkName", StrLang)}
        If StrBrId <> "" AndAlso objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId).Tables(0).Rows.Count > 0 Then Return {"0", FnMsg(StrErrMsg, "V023", "BrId", StrLang)}
        objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBanksysInit"" (""" & String.Join(""", """, StrBnkCols) & """) VALUES (" & String.Join(", ", StrBnkCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ")", ObjBnk)
        FnSetDetl(StrUnqId, ObjBnk(0), ObjDetl, StrApprove, StrUsr, StrDt, FnVal(dr, "LstApprvdBy"), FnVal(dr, "LstApprvdDt"), StrBrId)
        If StrBrId <> "" Then
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBrMst"" (""BrId"", ""BrName"", ""HLevel"", ""BusinessDate"", ""Approve"", ""CrtdBy"", ""CrtdDt"", ""LstApprvdBy"", ""LstApprvdDt"") VALUES ($1, $2, '1', $3, $4, $5, $6, $7, $8)",
                                       StrBrId, FnVal(ds.Tables("SAM_tBrMst").Rows(0), "BrName"), FnVal(dr, "BussDt"), StrApprove, StrUsr, StrDt, FnVal(dr, "LstApprvdBy"), FnVal(dr, "LstApprvdDt"))
        End If
        Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"), "")}
    End Function

    ''' <summary>
    ''' A rejection of the bank of row 0 of SAM_tBanksysInit (the screen passes "R", "N"): the
    ''' pending change is dropped and a bank never approved is marked rejected. "-1" when the bank
    ''' has a start-up record, else "0".
    ''' </summary>
    Public Function FuncSAM_SBranchUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As String, ByVal StrFlag1 As String, ByVal StrFlag2 As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBanksysInitDetl"" SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendToEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""BnkName"" = $1",
                                                         ds.Tables("SAM_tBanksysInit").Rows(0)("BnkName") & "", objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId"), objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt"))
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>The approved start-up record of the bank on the business date in DataSet XML, or "" when there is none.</summary>
    Public Function FuncSAM_sBanksInitSEL(ByVal StrUnqId As String, ByVal StrBnkName As String, ByVal StrBussDt As String) As String
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT b.*, d.""" & String.Join(""", d.""", StrDetlCols) & """ FROM ""SAM_tBanksysInit"" b LEFT JOIN ""SAM_tBanksysInitDetl"" d USING (""BnkName"") WHERE ""BnkName"" = $1 AND b.""BussDt"" = $2 AND COALESCE(d.""Approve"", 'Y') = 'Y'", StrBnkName, StrBussDt)
        If ds.Tables(0).Rows.Count = 0 Then Return ""
        ds.Tables(0).TableName = "SAM_tBanksysInit"
        Return objTDll.FnDSToXML(ds)
    End Function

    ''' <summary>The history entry of the PKID given, as table SAM_tBanksysInit.</summary>
    Public Function FuncSAM_sSelBranch_H(ByVal StrUnqId As String, ByVal StrPKID As String) As DataSet
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM ""SAM_tBanksysInit_H"" WHERE ""HistPKID""::text = $1", StrPKID)
        ds.Tables(0).TableName = "SAM_tBanksysInit"
        Return ds
    End Function

    ''' <summary>Stores the bank's own columns; a value given as Nothing keeps the stored one.</summary>
    Private Sub FnSetDetl(ByVal StrUnqId As String, ByVal ObjBnkName As Object, ByVal ObjDetl() As Object, ByVal StrApprove As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal ObjApprvdBy As Object, ByVal ObjApprvdDt As Object, ByVal StrBrId As String)
        Dim StrCols() As String = StrDetlCols.Concat({"Approve", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt", "FirstBrId", "BnkName"}).ToArray
        objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBanksysInitDetl"" (""" & String.Join(""", """, StrCols) & """) VALUES (" & String.Join(", ", StrCols.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ") ON CONFLICT (""BnkName"") DO UPDATE SET " &
                                   String.Join(", ", StrCols.Take(StrCols.Length - 1).Select(Function(StrCol) """" & StrCol & """ = COALESCE(EXCLUDED.""" & StrCol & """, ""SAM_tBanksysInitDetl"".""" & StrCol & """)")) & ", ""Reject"" = 'N', ""SendToEdit"" = 'N'",
                                   ObjDetl.Concat({StrApprove, StrCrtdBy, StrCrtdDt, ObjApprvdBy, ObjApprvdDt, If(StrBrId = "", Nothing, StrBrId), ObjBnkName}).ToArray)
    End Sub

    ''' <summary>The BrId of the screen's SAM_tBrMst row, "" when it has none.</summary>
    Private Function FnFirstBr(ByVal ds As DataSet) As String
        If Not ds.Tables.Contains("SAM_tBrMst") OrElse ds.Tables("SAM_tBrMst").Rows.Count = 0 Then Return ""
        Return FnVal(ds.Tables("SAM_tBrMst").Rows(0), "BrId") & ""
    End Function

    Private Function FnMsg(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal StrParam As String, ByVal StrLang As String) As String
        Return objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrParam, objTDll.FNReadResource(StrCode, StrLang, "MSG")), "")
    End Function

    Public Property ScrXmlSchema As String
End Class
