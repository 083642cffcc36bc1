Namespace SAM.BL
    ''' <summary>Checks of the report definition screen: whether a report exists (as BL_SAMSequenceCreator checks a record), and that its codes are given.</summary>
    Public Class BL_ReportGeneration_Add
        Inherits BL_SAMSequenceCreator

        ''' <summary>
        ''' "-1" when the report exists (the message block with V027 added, for a new entry), "0"
        ''' when it does not (with V017, for a modify or view).
        ''' </summary>
        Public Function FnChkOperationRptCode(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Return FnChkRec(New SAM.DAL.clsDAL_ReportGeneration_Add().FuncGetRptStatus(StrUnqId, StrRoutineRptCode & "", StrRptCode & "")(0) = "-1", StrErrMsg, StrLang)
        End Function

        ''' <summary>"-1" when both codes are given; else "0" and the message block with V013.</summary>
        Public Function FnChkValidRptCode(ByVal StrUnqId As String, ByVal StrRoutineRptCode As String, ByVal StrRptCode As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            If StrRoutineRptCode & "" <> "" AndAlso StrRptCode & "" <> "" Then Return {"-1", StrErrMsg}
            Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "Routine and report code", "", ""), "")}
        End Function
    End Class
End Namespace
