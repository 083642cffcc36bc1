Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.BL
    ''' <summary>Checks of the report definition screen: whether a report exists, and that its codes are given.</summary>
    Public Class BL_ReportGeneration_Add
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        Public Property ScrXmlCaption As String
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' "-1" when the report exists (the message block with V027 added, for a new entry), "0"
        ''' when it does not (with V017, for a modify or view).
        ''' </summary>
        Public Function FnChkOperationRptCode(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""RptCode"" FROM ""FRW_tSchldRpts"" WHERE ""RoutineRptCode"" = $1 AND ""RptCode"" = $2", StrRoutineRptCode & "", StrRptCode & "")
            Dim StrCode As String = If(ds.Tables(0).Rows.Count > 0, "V027", "V017")
            Return {If(StrCode = "V027", "-1", "0"), objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
        End Function

        ''' <summary>"-1" when both codes are given; else "0" and the message block with V013.</summary>
        Public Function FnChkValidRptCode(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If StrRoutineRptCode & "" <> "" AndAlso StrRptCode & "" <> "" Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "Routine and report code", "", ""), "")}
        End Function
    End Class
End Namespace
