Namespace FRW.TTUnAuthorized
    ''' <summary>
    ''' The unauthorised store (table SAM_tUnAuth): a record's pending screen XML, kept by menu and
    ''' record key until a second user approves or rejects it. A menu needs approval when its
    ''' SAM_tMenu row has ApprvLvls above 0, and is approved after that many users.
    ''' Every call runs on the connection and transaction of the key given.
    ''' </summary>
    Public Class TTUnAuthorized
        Private objtxn As New DAComCon
        Private objTDll As New TTDeveloper.StrManip
        Private Const StrSelect As String = "SELECT ""ScreenXml"", ""PKID"", ""MnuId"", ""TblVal"", ""BrId"", ""CrtdBy"", ""CrtdDt"", ""ApprvCnt"", ""ApprvdBy"" FROM ""SAM_tUnAuth"" "

        ''' <summary>Nothing to set up: each call takes its connection from DAComCon by key.</summary>
        Public Sub FuncInitComp()
        End Sub

        ''' <summary>Stores a pending record; element 1 is its PKID.</summary>
        Public Function FnInsertUnAuth(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, ByVal StrExtVal As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String, ByVal StrScreenXml As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "INSERT INTO ""SAM_tUnAuth"" (""MnuId"", ""TblVal"", ""BrId"", ""ExtVal"", ""ScreenXml"", ""CrtdBy"", ""CrtdDt"") VALUES ($1, $2, $3, $4, $5, $6, $7) RETURNING ""PKID""", StrMnuId, StrTblVal, StrBrId, StrExtVal, StrScreenXml, StrCrtdBy, StrCrtdDt)
            Return {"-1", CStr(ds.Tables(0).Rows(0)(0))}
        End Function

        ''' <summary>"-1" and the pending record (its first cell the screen XML) when the record has one, else "0".</summary>
        Public Function FnFetchFrmUnAuth(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String) As String()
            Return FnRtnRec(objtxn.FuncExecuteDS(StrUnqId, StrSelect & "WHERE ""MnuId"" = $1 AND ""TblVal"" = $2", StrMnuId, StrTblVal))
        End Function

        ''' <summary>As FnFetchFrmUnAuth, by the pending record's PKID.</summary>
        Public Function FnGETUnAuth(ByVal StrUnqId As String, ByVal StrPKID As String) As String()
            Return FnRtnRec(objtxn.FuncExecuteDS(StrUnqId, StrSelect & "WHERE ""PKID""::text = $1", StrPKID))
        End Function

        ''' <summary>Replaces the pending screen XML and maker; approvals given so far start again.</summary>
        Public Function FnUpdateUnAuth(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, ByVal StrExtVal As String, ByVal StrScreenXml As String, ByVal StrCrtdBy As String, ByVal StrCrtdDt As String) As String()
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUnAuth"" SET ""ScreenXml"" = $3, ""ExtVal"" = $4, ""CrtdBy"" = $5, ""CrtdDt"" = $6, ""ApprvCnt"" = 0, ""ApprvdBy"" = '' WHERE ""MnuId"" = $1 AND ""TblVal"" = $2", StrMnuId, StrTblVal, StrScreenXml, StrExtVal, StrCrtdBy, StrCrtdDt)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Public Function FnDeleteUnAuth(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tUnAuth"" WHERE ""MnuId"" = $1 AND ""TblVal"" = $2", StrMnuId, StrTblVal)
            Return {"-1", ""}
        End Function

        ''' <summary>Removes a record's pending entries before the record is deleted; "0" and an E001 message block when that fails.</summary>
        Public Function FnDelUnAuthRecs(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrLang As String) As String()
            Try
                Return FnDeleteUnAuth(StrUnqId, StrMnuId, StrTblVal, "")
            Catch ex As Npgsql.NpgsqlException
                Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
                Return {"0", objXMLMsg.FuncAppendMessage("", "E001", "ERROR", objTDll.FNReadResource("E001", StrLang, "MSG"), "")}
            End Try
        End Function

        ''' <summary>"-1" and the number of approvals when the menu needs approval, else "0".</summary>
        Public Function FnChkApprv(ByVal StrUnqId As String, ByVal StrMnuId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ApprvLvls"" FROM ""SAM_tMenu"" WHERE ""MnuId"" = $1 AND ""ApprvLvls"" > 0", StrMnuId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", CStr(ds.Tables(0).Rows(0)(0))}
        End Function

        ''' <summary>
        ''' One user's approval of the pending record. "1": the last approval, element 1 holds the
        ''' pending record (first cell the screen XML), which the caller applies and deletes; "2":
        ''' recorded, more approvals are needed; "3": no pending record; "4": the approver made the
        ''' record; "5": the approver has already approved it.
        ''' </summary>
        Public Function FnApprove(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, ByVal StrApprvBy As String, ByVal StrApprvDt As String, Optional ByVal StrMode As String = "") As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, StrSelect & "WHERE ""MnuId"" = $1 AND ""TblVal"" = $2 FOR UPDATE", StrMnuId, StrTblVal)
            If ds.Tables(0).Rows.Count = 0 Then Return {"3", ""}
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            If dr("CrtdBy") & "" = StrApprvBy Then Return {"4", ""}
            If CStr(dr("ApprvdBy")).Split("|"c).Contains(StrApprvBy) Then Return {"5", ""}
            Dim StrLvls() As String = FnChkApprv(StrUnqId, StrMnuId)
            If StrLvls(0) = "-1" AndAlso CInt(dr("ApprvCnt")) + 1 < CInt(StrLvls(1)) Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tUnAuth"" SET ""ApprvCnt"" = ""ApprvCnt"" + 1, ""ApprvdBy"" = ""ApprvdBy"" || $2 || '|' WHERE ""PKID"" = $1", dr("PKID"), StrApprvBy)
                Return {"2", ""}
            End If
            Return {"1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>Drops the record's pending entry: "-1" when it had one, else "0".</summary>
        Public Function FnReject(ByVal StrUnqId As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByVal StrBrId As String, Optional ByVal StrMode As String = "", Optional ByVal StrScreenXml As String = "", Optional ByVal StrRejBy As String = "", Optional ByVal StrRejDt As String = "") As String()
            Dim StrRet() As String = FnFetchFrmUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId)
            If StrRet(0) = "-1" Then FnDeleteUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId)
            Return {StrRet(0), ""}
        End Function

        Private Function FnRtnRec(ByVal ds As DataSet) As String()
            Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
