Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business-operation details screen: the profile of a business operation at
    ''' an operating branch (SAM_tBusnsOprtnBrchProfile, keyed by OprtngBrId and OprtnId) and its
    ''' detail rows (SAM_tBusnsOprtnBrchProfileDtl: PrdId and MaxAmt). The screen carries the rows as
    ''' one attribute-format XML string in TBLCONTROL.BoBrchProfileDetls_GrdXml. Each call takes the
    ''' screen XML with its entity variables.
    ''' </summary>
    Public Class clsDAL_BODetails_Add
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private Const StrKey As String = " WHERE ""OprtngBrId"" = $1 AND ""OprtnId"" = $2"

        ''' <summary>
        ''' Adds the profile and its rows: "-1", a P006 message block and the key ("OprtngBrId|OprtnId"),
        ''' or "0" and V027 when the profile exists. It is approved at once when the menu needs no approval.
        ''' </summary>
        Public Function FnsBOProfCEnty(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tBusnsOprtnBrchProfile""" & StrKey, dr("OprtngBrId"), dr("OprtnId")).Tables(0).Rows.Count > 0 Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V027", "VALIDATION", objTDll.FNReadResource("V027", "en-US")), ""}
            End If
            Dim BlnAuto As Boolean = objuna.FnChkApprv(StrUnqId, objTDll.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "0"
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnBrchProfile"" (""OprtngBrId"", ""OprtnId"", ""Approve"", ""SendToEdit"", ""CrtdBy"", ""CrtdDt"", ""LstApprvdBy"", ""LstApprvdDt"") VALUES ($1, $2, $3, 'N', $4, $5, $6, $7)",
                                       dr("OprtngBrId"), dr("OprtnId"), If(BlnAuto, "Y", "N"), dr("CRTDBY"), dr("CRTDDT"), If(BlnAuto, "AUTO", Nothing), If(BlnAuto, dr("CRTDDT"), Nothing))
            FnInsRows(StrUnqId, ds)
            Return {"-1", objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTDll.FNReadResource("P006", "en-US")), dr("OprtngBrId") & "|" & dr("OprtnId")}
        End Function

        ''' <summary>
        ''' The stored profile's side of a save, by the evOprtnTag of the XML: "MC" replaces the rows
        ''' when the menu needs no approval, else marks the profile as changed (SendToEdit Y); "A"
        ''' applies the rows of the XML and marks it approved; "R" drops the change mark. "-1", the
        ''' message block (P001 for "MC") and the key, or "0" when the profile is not there.
        ''' </summary>
        Public Function FnsUpdBOProfEnty(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)
            Dim StrMode As String = objTDll.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim StrSet As String = """SendToEdit"" = 'N', ""LstModBy"" = $3, ""LstModDt"" = $4"
            If StrMode = "MC" AndAlso objuna.FnChkApprv(StrUnqId, objTDll.FnRtnEntColValue(ColnEntVar, "evMnuId"))(0) = "-1" Then
                StrSet = """SendToEdit"" = 'Y', ""LstModBy"" = $3, ""LstModDt"" = $4"
            ElseIf StrMode <> "R" Then
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnBrchProfileDtl""" & StrKey, dr("OprtngBrId"), dr("OprtnId"))
                FnInsRows(StrUnqId, ds)
                If StrMode = "A" Then StrSet = """Approve"" = 'Y', ""SendToEdit"" = 'N', ""LstApprvdBy"" = $3, ""LstApprvdDt"" = $4"
            End If
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBusnsOprtnBrchProfile"" SET " & StrSet & StrKey, dr("OprtngBrId"), dr("OprtnId"), objTDll.FnRtnEntColValue(ColnEntVar, "evUsrId"), objTDll.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            If IntRows = 0 Then Return {"0", StrErrMsg, ""}
            If StrMode = "MC" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US"))
            Return {"-1", StrErrMsg, dr("OprtngBrId") & "|" & dr("OprtnId")}
        End Function

        ''' <summary>
        ''' "-1" and the profile's rows as table ITEMDET, or "1" when there is no profile (for the
        ''' view ("V"), no approved one).
        ''' </summary>
        Public Function FnsDEPSelDDCEnty(ByVal StrUnqId As String, ByVal StrMode As String, ByVal StrOprtnId As String, ByVal StrBrId As String, ByVal IntFlag As Integer) As String()
            Dim dsHdr As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""Approve"" FROM ""SAM_tBusnsOprtnBrchProfile""" & StrKey, StrBrId, StrOprtnId)
            If dsHdr.Tables(0).Rows.Count = 0 OrElse (StrMode = "V" AndAlso dsHdr.Tables(0).Rows(0)(0) & "" <> "Y") Then Return {"1", ""}
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""PrdId"", ""MaxAmt"" FROM ""SAM_tBusnsOprtnBrchProfileDtl""" & StrKey & " ORDER BY ""PrdId""", StrBrId, StrOprtnId)
            ds.Tables(0).TableName = "ITEMDET"
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>"-1" and the profile's SendToEdit, LstModBy and LstModDt, or "0" when it is not there.</summary>
        Public Function FnFetchRecStatus(ByVal StrUnqId As String, ByVal StrBrId As String, ByVal StrOprtnId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""SAM_tBusnsOprtnBrchProfile""" & StrKey, StrBrId, StrOprtnId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrBrId As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnBrchProfileDtl""" & StrKey, StrBrId, StrOprtnId)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tBusnsOprtnBrchProfile""" & StrKey, StrBrId, StrOprtnId)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        Private Sub FnInsRows(ByVal StrUnqId As String, ByVal ds As DataSet)
            Dim dr As DataRow = ds.Tables("SAM_tBusnsOprtnBrchProfile").Rows(0)
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("BoBrchProfileDetls_GrdXml") & "")
            If dsGrid.Tables.Count = 0 Then Return
            For Each drRow As DataRow In dsGrid.Tables(0).Rows
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tBusnsOprtnBrchProfileDtl"" (""OprtngBrId"", ""OprtnId"", ""PrdId"", ""MaxAmt"") VALUES ($1, $2, $3, $4)", dr("OprtngBrId"), dr("OprtnId"), drRow("PrdId"), drRow("MaxAmt"))
            Next
        End Sub
    End Class
End Namespace
