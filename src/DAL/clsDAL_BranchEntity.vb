Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the branch screen: the branches (SAM_tBrMst, one row a BrId) and their
    ''' history (SAM_tBrMst_H, the branch as it was before each change applied).
    ''' </summary>
    Public Class clsDAL_BranchEntity
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New clsXMLMessage
        Private Const StrTbl As String = "SAM_tBrMst"
        Private Shared ReadOnly StrCols() As String = {"BrId", "BrName", "BrType", "Category", "Grade", "IsParent", "HLevel", "LowLevel", "BrRefCode", "BrLimit", "BrLCy", "BrMICR", "StatutoryId", "BrManager", "Designation", "DtofBegin", "AlterBrId", "GLHeadId"}
        Private Shared ReadOnly StrAudCols() As String = {"Approve", "CrtdBy", "CrtdDt", "LstApprvdBy", "LstApprvdDt"}

        ''' <summary>
        ''' Stores a new branch from row 0 of SAM_tBrMst, approved ("Y") or awaiting approval ("N")
        ''' as StrApprove says, made by evUsrId on evLogDt: "-1" and the message block with P006,
        ''' or "0" with V023 when the BrId is taken.
        ''' </summary>
        Public Function FuncSAM_sBranchInsert(ByVal StrXml As String, ByVal StrApprove As String, ByVal StrUnqId As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
            Dim StrLang As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            If FuncSAM_sBranchSelect(StrUnqId, dr("BrId") & "") <> "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", clsXMLMessage.FnAssgnMsgParam("BrId", objTDll.FNReadResource("V023", StrLang, "MSG")), "")}
            End If
            Dim ObjValues() As Object = StrCols.Select(Function(StrCol) FnVal(dr, StrCol)).Concat({StrApprove, objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId"), objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt"), FnVal(dr, "LstApprvdBy"), FnVal(dr, "LstApprvdDt")}).ToArray
            Dim StrAll() As String = StrCols.Concat(StrAudCols).ToArray
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, StrAll) & """) VALUES (" & String.Join(", ", StrAll.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ")", ObjValues)
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", StrLang, "MSG"), "")}
        End Function

        ''' <summary>
        ''' Applies a save to the stored branch of row 0 of SAM_tBrMst. The flags name the save:
        ''' "Y","N" a direct modification (LSTMODBY, LSTMODDT from the row) and "N","Y" an approval
        ''' by evUsrId, each keeping the old branch in the history first; "R","N" a rejection, which
        ''' leaves the values and marks a branch never approved as rejected. "-1" when the branch is
        ''' stored, else "0".
        ''' </summary>
        Public Function FuncSAM_SBranchUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As String, ByVal StrFlag1 As String, ByVal StrFlag2 As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables(StrTbl).Rows(0)
            Dim StrUsr As String = objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim StrDt As String = objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim IntRows As Integer
            If StrFlag1 = "R" Then
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendToEdit"" = 'N', ""LstModBy"" = $2, ""LstModDt"" = $3 WHERE ""BrId"" = $1", dr("BrId") & "", StrUsr, StrDt)
                Return {If(IntRows > 0, "-1", "0"), ""}
            End If
            Dim StrHist As String = String.Join(""", """, StrCols.Concat(StrAudCols).Concat({"Reject", "SendToEdit", "LstModBy", "LstModDt"}))
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" (""" & StrHist & """) SELECT """ & StrHist & """ FROM """ & StrTbl & """ WHERE ""BrId"" = $1", dr("BrId") & "")
            Dim ObjValues As New List(Of Object)(StrCols.Select(Function(StrCol) FnVal(dr, StrCol)))
            Dim StrSet As String = String.Join(", ", StrCols.Skip(1).Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 2)))
            If StrFlag2 = "Y" Then
                StrSet &= ", ""Approve"" = 'Y', ""Reject"" = 'N', ""SendToEdit"" = 'N', ""LstApprvdBy"" = $" & (StrCols.Length + 1) & ", ""LstApprvdDt"" = $" & (StrCols.Length + 2)
                ObjValues.AddRange({StrUsr, StrDt})
            Else
                StrSet &= ", ""LstModBy"" = $" & (StrCols.Length + 1) & ", ""LstModDt"" = $" & (StrCols.Length + 2)
                ObjValues.AddRange({FnVal(dr, "LSTMODBY"), FnVal(dr, "LSTMODDT")})
            End If
            IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET " & StrSet & " WHERE ""BrId"" = $1", ObjValues.ToArray)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The stored branch as table SAM_tBrMst in DataSet XML, or "" when there is none.</summary>
        Public Function FuncSAM_sBranchSelect(ByVal StrUnqId As String, ByVal StrBrId As String) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT """ & String.Join(""", """, StrCols) & """ FROM """ & StrTbl & """ WHERE ""BrId"" = $1", StrBrId)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            ds.Tables(0).TableName = StrTbl
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>The history entry of the PKID given, as table SAM_tBrMst.</summary>
        Public Function FuncSAM_sSelBranch_H(ByVal StrUnqId As String, ByVal StrPKID As String) As DataSet
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1", StrPKID)
            ds.Tables(0).TableName = StrTbl
            Return ds
        End Function

        ''' <summary>"0" when the GL head is already the head of another branch, else "-1".</summary>
        Public Function FuncSAM_sValidGL(ByVal StrUnqId As String, ByVal AllowOverride As String, ByVal StrGLHeadId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM """ & StrTbl & """ WHERE ""GLHeadId"" = $1 AND $1 <> ''", StrGLHeadId & "")
            Return {If(ds.Tables(0).Rows.Count > 0, "0", "-1"), ""}
        End Function

        ''' <summary>The cell as text, Nothing when the row lacks the column or the cell is empty.</summary>
        Friend Shared Function FnVal(ByVal dr As DataRow, ByVal StrCol As String) As Object
            If Not dr.Table.Columns.Contains(StrCol) OrElse IsDBNull(dr(StrCol)) Then Return Nothing
            Return CStr(dr(StrCol))
        End Function

        Public Property ScrXmlSchema As String
    End Class
End Namespace
