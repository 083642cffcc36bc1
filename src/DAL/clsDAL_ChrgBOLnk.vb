Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the charges linked to a business operation: a link (SAM_tChrgBOLnk, keyed by
    ''' OprtnId and VrsnNo, the screen's second and fourth columns) and its charges
    ''' (SAM_tChrgBOLnkDtl: ChrgID and ChrgAmt from the charge master SAM_tChargeEntity). The screen
    ''' carries the charges as one attribute-format XML string in TBLCONTROL.ChrgDetls_GrdXml. A change
    ''' applied with history kept stores the old charges in SAM_tChrgBOLnk_H under a new HistPKID.
    ''' </summary>
    Public Class clsDAL_ChrgBOLnk
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private Const StrKey As String = " WHERE ""OprtnId"" = $1 AND ""VrsnNo"" = $2"

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Adds the link of the screen DataSet XML with its charges: "-1", or "0" when it exists. It is
        ''' approved at once when the screen's menu (SAM_tMenu.ScrId) needs no approval.
        ''' </summary>
        Public Function FnInsert(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrHistory As String, ByVal StrUsrId As String, ByVal StrDt As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            If objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tChrgBOLnk""" & StrKey, dr(1), dr(3)).Tables(0).Rows.Count > 0 Then Return {"0", ""}
            Dim StrApprove As String = If(objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM ""SAM_tMenu"" WHERE ""ScrId"" = $1 AND ""ApprvLvls"" > 0", StrScrId).Tables(0).Rows.Count = 0, "Y", "N")
            objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tChrgBOLnk"" (""BrId"", ""OprtnId"", ""OprtnName"", ""VrsnNo"", ""Approve"", ""SendToEdit"", ""CrtdBy"", ""CrtdDt"") VALUES ($1, $2, $3, $4, $5, 'N', $6, $7)",
                                       dr(0), dr(1), dr(2), dr(3), StrApprove, StrUsrId, StrDt)
            FnInsCharges(StrUnqId, ds)
            Return {"-1", ""}
        End Function

        ''' <summary>
        ''' The stored link's side of a save by the operation tag. "MC" with SendToEdit "Y" only marks
        ''' the link as changed; "R" drops that mark; otherwise ("MC" without approval, "A") the
        ''' charges of the XML replace the stored ones, the old ones going to the history when
        ''' StrHistory is "Y", and "A" marks the link approved. "-1" when the link was there, else "0".
        ''' </summary>
        Public Function FnUpdate(ByVal StrUnqId As String, ByVal StrXml As String, ByVal StrScrId As String, ByVal StrHistory As String, ByVal StrUsrId As String, ByVal StrDt As String, ByVal StrMode As String, ByVal StrSendToEdit As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(StrXml)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim StrSet As String = """SendToEdit"" = $3, ""LstModBy"" = $4, ""LstModDt"" = $5"
            If StrMode = "A" Or (StrMode = "MC" And StrSendToEdit = "N") Then
                If StrHistory = "Y" Then
                    objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tChrgBOLnk_H"" (""OprtnId"", ""VrsnNo"", ""ChrgDetls_GrdXml"", ""CrtdBy"", ""CrtdDt"") VALUES ($1, $2, $3, $4, $5)", dr(1), dr(3), FnCharges(StrUnqId, dr(1), dr(3), False), StrUsrId, StrDt)
                End If
                objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tChrgBOLnkDtl""" & StrKey, dr(1), dr(3))
                FnInsCharges(StrUnqId, ds)
                If StrMode = "A" Then StrSet = """Approve"" = 'Y', ""SendToEdit"" = $3, ""LstApprvdBy"" = $4, ""LstApprvdDt"" = $5"
            End If
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tChrgBOLnk"" SET " & StrSet & StrKey, dr(1), dr(3), StrSendToEdit, StrUsrId, StrDt)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The charges of a link (approved links only when BlnApproved), or "" when there is none.</summary>
        Public Function FnSelectChrgBO(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrVrsnNo As String, ByVal BlnApproved As Boolean) As String
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT d.""ChrgID"", d.""ChrgAmt"" FROM ""SAM_tChrgBOLnkDtl"" d JOIN ""SAM_tChrgBOLnk"" h USING (""OprtnId"", ""VrsnNo"") WHERE d.""OprtnId"" = $1 AND d.""VrsnNo"" = $2" & If(BlnApproved, " AND h.""Approve"" = 'Y'", "") & " ORDER BY d.""ChrgID""", StrOprtnId, StrVrsnNo)
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>As FnSelectChrgBO, for the view.</summary>
        Public Function FnViewSelChrgBOLnk(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal StrVrsnNo As String, ByVal BlnApproved As Boolean) As String
            Return FnSelectChrgBO(StrUnqId, StrOprtnId, StrVrsnNo, BlnApproved)
        End Function

        ''' <summary>"-1" and the link's SendToEdit, LstModBy and LstModDt, or "0" when it is not there.</summary>
        Public Function FuncGetheadStatus(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrVrsnNo As String, ByVal BlnApproved As Boolean) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendToEdit"", ""LstModBy"", ""LstModDt"" FROM ""SAM_tChrgBOLnk""" & StrKey, StrOprtnId, StrVrsnNo)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>As FuncGetheadStatus, answering "1" when the link is there.</summary>
        Public Function FnFetchRecStat(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrVrsnNo As String) As String()
            Dim StrRet() As String = FuncGetheadStatus(StrUnqId, StrOprtnId, StrVrsnNo, False)
            Return {If(StrRet(0) = "-1", "1", "0"), StrRet(1)}
        End Function

        ''' <summary>"-1" and the charges kept in the history under the HistPKID given, else "0".</summary>
        Public Function FnSelect_H(ByVal StrUnqId As String, ByVal StrPKID As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""ChrgDetls_GrdXml"" FROM ""SAM_tChrgBOLnk_H"" WHERE ""HistPKID""::text = $1", StrPKID)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", ds.Tables(0).Rows(0)(0) & ""}
        End Function

        Public Function FnDelete(ByVal StrUnqId As String, ByVal StrOprtnId As String, ByVal StrVrsnNo As String) As String()
            objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tChrgBOLnkDtl""" & StrKey, StrOprtnId, StrVrsnNo)
            Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "DELETE FROM ""SAM_tChrgBOLnk""" & StrKey, StrOprtnId, StrVrsnNo)
            Return {If(IntRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>"-1" and the GL head (SAM_tGLHeadMst), or "0" and a V031 message block when there is none.</summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrGLHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""GLHeadId"", ""HeadName"" FROM ""SAM_tGLHeadMst"" WHERE ""GLHeadId"" = $1", StrGLHeadId)
            If ds.Tables(0).Rows.Count > 0 Then Return {"-1", objTDll.FnDSToXML(ds)}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("GL head", objTDll.FNReadResource("V031", StrLang)))}
        End Function

        ''' <summary>The charge rows of the screen's grid (TBLCONTROL.ChrgDetls_GrdXml); none when it is empty.</summary>
        Public Function FnGridRows(ByVal ds As DataSet) As DataRow()
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("ChrgDetls_GrdXml") & "")
            If dsGrid.Tables.Count = 0 Then Return {}
            Return dsGrid.Tables(0).Select
        End Function

        Private Sub FnInsCharges(ByVal StrUnqId As String, ByVal ds As DataSet)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            For Each drChrg As DataRow In FnGridRows(ds)
                objtxn.FuncExecuteNonQuery(StrUnqId, "INSERT INTO ""SAM_tChrgBOLnkDtl"" (""OprtnId"", ""VrsnNo"", ""ChrgID"", ""ChrgAmt"") VALUES ($1, $2, $3, $4)", dr(1), dr(3), drChrg("ChrgID"), drChrg("ChrgAmt"))
            Next
        End Sub

        Private Function FnCharges(ByVal StrUnqId As String, ByVal ObjOprtnId As Object, ByVal ObjVrsnNo As Object, ByVal BlnApproved As Boolean) As String
            Dim dsChrg As DataSet = objTDll.FnXMLToDS(FnSelectChrgBO(StrUnqId, ObjOprtnId & "", ObjVrsnNo & "", BlnApproved))
            dsChrg.DataSetName = "ITEMDET"
            Return objTDll.FnXMLInAttrFrmt(dsChrg)
        End Function
    End Class
End Namespace
