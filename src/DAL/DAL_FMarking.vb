Imports TTDataAccess.FRW.TTDataAccess
''' <summary>
''' Data access of the marking screen: the certificate details of a deposit account (table
''' DEP_tDupCertDetl, keyed by BrID, PrdID and AcctID, with its history DEP_tDupCertDetl_H), the
''' accounts (DEP_tAcctMst) and the GL heads (SAM_tGLHeadMst). The receipt-number screen keeps its
''' fields of the same record; each screen writes only the columns its screen XML holds.
''' </summary>
Public Class DAL_FMarking
    Protected objtxn As New DAComCon
    Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const StrTbl As String = "DEP_tDupCertDetl"
    Private Const StrKey As String = " WHERE ""BrID"" = $1 AND ""PrdID"" = $2 AND ""AcctID"" = $3"
    ''' <summary>The record's columns that the screens send.</summary>
    Private Shared ReadOnly StrCols() As String = {"CustID", "BrID", "BrName", "PrdID", "PrdName", "AcctID", "CertType", "SubmissionDate", "EndDate", "CBOAutoMaturity", "Autoreneval", "Renevaltype",
        "leanmarking", "leanmarktype", "CBOCertType", "CBOTaxReason", "SLAB1AMTFRM", "SLAB1AMTTO", "SLAB2AMTFRM", "SLAB2AMTTO", "SLAB1PERCENT", "SLAB2PERCENT", "TXTPAYTO", "TXTIFSC",
        "RcptNo", "CertIssDt", "TXTold_micrno", "TXTOLD_IFICCODE", "TXTOLD_BANKNAME", "TXTOLD_IFSCACCTID", "TXTOLD_BRNAME"}

    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ''' <summary>The stored record of the account: "-1" and its row, or "0".</summary>
    Public Function FnGetARCAmt(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrAcctId As String, ByVal StrCertType As String) As String()
        Return FnRtnRec(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & """" & StrKey, StrBrId, StrPrdId, StrAcctId))
    End Function

    ''' <summary>
    ''' The account as a new record starts from it (BlnStored False: an active account, with its
    ''' branch and product names), or its approved stored record (True): "-1" and the row, or "0".
    ''' </summary>
    Public Function FuncGetHeadStatus(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrAcctId As String, ByVal BlnStored As Boolean) As String()
        If BlnStored Then Return FnRtnRec(objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & """" & StrKey & " AND ""Approve"" = 'Y'", StrBrId, StrPrdId, StrAcctId))
        Return FnRtnRec(objtxn.FuncExecuteDS(StrUnqId, "SELECT '' AS ""CustID"", a.""BrID"", b.""BrName"", a.""PrdID"", p.""PrdName"", a.""AcctID"", '' AS ""CertType"", a.""AcctName"" FROM ""DEP_tAcctMst"" a JOIN ""DEP_tPrdMst"" p ON p.""PrdID"" = a.""PrdID"" " &
                                                "LEFT JOIN ""SAM_tBrMst"" b ON b.""BrId"" = a.""BrID"" WHERE a.""BrID"" = $1 AND a.""PrdID"" = $2 AND a.""AcctID"" = $3 AND a.""Status"" = 'A'", StrBrId, StrPrdId, StrAcctId))
    End Function

    ''' <summary>The GL head: "-1" and its row, or "0" and V031.</summary>
    Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrGLHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""GLHeadId"", ""HeadName"" AS ""GLHeadName"" FROM ""SAM_tGLHeadMst"" WHERE ""GLHeadId"" = $1", StrGLHeadId)
        If ds.Tables(0).Rows.Count > 0 Then Return {"-1", objTDll.FnDSToXML(ds)}
        Dim StrCaption As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "GLHeadId")
        Dim StrText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrCaption, objTDll.FNReadResource("V031", StrLang, "MSG"))
        Return {"0", New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", StrText, StrCaption)}
    End Function

    ''' <summary>Inserts the record of the screen XML, unapproved: "-1", or "0" when the account has one.</summary>
    Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String) As String()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(StrTbl).Rows(0)
        Dim StrSent() As String = FnSentCols(dr)
        Dim ObjValues As New List(Of Object)(StrSent.Select(Function(StrCol) dr(StrCol)))
        ObjValues.AddRange({StrCrtdBy, StrCrtdDt})
        Dim StrBy As String = "$" & (StrSent.Length + 1)
        Dim StrDt As String = "$" & (StrSent.Length + 2)
        Try
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & """ (""" & String.Join(""", """, StrSent) & """, ""Approve"", ""Reject"", ""SendtoEdit"", ""CrtdBy"", ""CrtdDt"", ""LstModBy"", ""LstModDt"") VALUES (" &
                                   String.Join(", ", StrSent.Select(Function(StrCol, IntI) "$" & (IntI + 1))) & ", 'N', 'N', 'Y', " & StrBy & ", " & StrDt & ", " & StrBy & ", " & StrDt & ")", ObjValues.ToArray)
        Catch ex As Npgsql.PostgresException When ex.SqlState = Npgsql.PostgresErrorCodes.UniqueViolation
            Return {"0", ""}
        End Try
        Return {"-1", ""}
    End Function

    ''' <summary>
    ''' The record's side of a save, by StrFlag: "Y" marks it changed and awaiting approval; "N"
    ''' takes the screen XML's values and approves it (the old record first kept in the history
    ''' when StrIsHistory is Y); "R" drops the pending change, and a record never approved is
    ''' marked rejected. "-1" when the record was there, else "0".
    ''' </summary>
    Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrIsHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrOprtn As String, ByVal StrFlag As String) As String()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables(StrTbl).Rows(0)
        Dim ObjKey() As Object = {dr("BrID"), dr("PrdID"), dr("AcctID")}
        Dim IntRows As Integer
        Select Case StrFlag
            Case "Y"
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""SendtoEdit"" = 'Y', ""LstModBy"" = $4, ""LstModDt"" = $5" & StrKey, ObjKey.Concat({StrUsrId, StrDt}).ToArray)
            Case "R"
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET ""Reject"" = CASE WHEN ""Approve"" = 'Y' THEN 'N' ELSE 'Y' END, ""SendtoEdit"" = 'N', ""LstModBy"" = $4, ""LstModDt"" = $5" & StrKey, ObjKey.Concat({StrUsrId, StrDt}).ToArray)
            Case Else
                If StrIsHistory = "Y" Then objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO """ & StrTbl & "_H"" SELECT nextval(pg_get_serial_sequence('""" & StrTbl & "_H""', 'HistPKID')), * FROM """ & StrTbl & """" & StrKey, ObjKey)
                Dim StrSent() As String = FnSentCols(dr)
                IntRows = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE """ & StrTbl & """ SET " & String.Join(", ", StrSent.Select(Function(StrCol, IntI) """" & StrCol & """ = $" & (IntI + 6))) &
                                                     ", ""Approve"" = 'Y', ""Reject"" = 'N', ""SendtoEdit"" = 'N', ""LstApprvdBy"" = $4, ""LstApprvdDt"" = $5" & StrKey, ObjKey.Concat({StrUsrId, StrDt}).Concat(StrSent.Select(Function(StrCol) dr(StrCol))).ToArray)
        End Select
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>The history entry of the PKID given, as table DEP_tDupCertDetl: "-1" and its row, or "0".</summary>
    Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrPKID As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM """ & StrTbl & "_H"" WHERE ""HistPKID""::text = $1", StrPKID)
        ds.Tables(0).TableName = StrTbl
        Return FnRtnRec(ds)
    End Function

    Public Function FnDelete(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrPrdId As String, ByVal StrAcctId As String) As String()
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM """ & StrTbl & """" & StrKey, StrBrId, StrPrdId, StrAcctId)
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function

    ''' <summary>The record's columns that the row holds.</summary>
    Private Function FnSentCols(ByVal dr As DataRow) As String()
        Return StrCols.Where(Function(StrCol) dr.Table.Columns.Contains(StrCol)).ToArray
    End Function

    Protected Function FnRtnRec(ByVal ds As DataSet) As String()
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
    End Function
End Class
