Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
''' <summary>Business checks of the target screen on its SAM_tTargetEnt row.</summary>
Public Class clsBL_SAM_TargetEntity
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage

    ''' <summary>
    ''' The target's branch is a stored branch (V031) and, for any operation but a new entry ("N"),
    ''' its TargetID is given (V013): "-1" and "", or "0" and the screen XML with the message.
    ''' </summary>
    Public Function FnKeyFiledValdtion(ByVal StrUnqId As String, ByVal StrXml As String) As String()
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Nothing
        Dim StrErrMsg As String = ""
        objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
        Dim dr As DataRow = ds.Tables("SAM_tTargetEnt").Rows(0)
        Dim StrCode As String = ""
        Dim StrCol As String = ""
        If objTDll.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "N" AndAlso dr("TargetID") & "" = "" Then
            StrCode = "V013"
            StrCol = "TargetID"
        ElseIf objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", dr("BrID") & "").Tables(0).Rows.Count = 0 Then
            StrCode = "V031"
            StrCol = "BrID"
        End If
        If StrCode = "" Then Return {"-1", ""}
        Dim StrText As String = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tTargetEnt", StrCol), objTDll.FNReadResource(StrCode, objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"))
        Return {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", StrText, ""))}
    End Function

    Public Property ScrXmlSchema As String

    Public Property ScrXmlCaption As String
End Class
