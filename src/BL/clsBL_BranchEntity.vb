Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace SAM_BL
    ''' <summary>
    ''' Business checks of the branch screen on the branches (SAM_tBrMst): the branch key and its
    ''' place in the hierarchy. Each answers "-1" and an empty message block when the check holds,
    ''' else "0" and the message block.
    ''' </summary>
    Public Class clsBL_BranchEntity
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New clsXMLMessage

        ''' <summary>"0" with V023 when the screen's branch is already stored, else "-1".</summary>
        Public Function FnChkBranch(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If FnBrExists(StrUnqId, ds.Tables("SAM_tBrMst").Rows(0)("BrId") & "") Then
                Return {"0", FnMsg(StrErrMsg, "V023", ColnEntVar, "BrId")}
            End If
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>
        ''' The branch's hierarchy level is a whole number above zero (V082), and a parent it names
        ''' (IsParent) is a stored branch on a higher level, that is a smaller number (V002).
        ''' </summary>
        Public Function FnHlevelvaldtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            Dim IntLevel As Integer
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("SAM_tBrMst").Rows(0)
            If Not Integer.TryParse(dr("HLevel") & "", IntLevel) OrElse IntLevel < 1 Then Return {"0", FnMsg(StrErrMsg, "V082", ColnEntVar, "HLevel")}
            If dr("IsParent") & "" = "" Then Return {"-1", StrErrMsg}
            Dim dsParent As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1 AND ""HLevel"" ~ '^[0-9]+$' AND ""HLevel""::integer < $2", dr("IsParent") & "", IntLevel)
            If dsParent.Tables(0).Rows.Count = 0 Then Return {"0", FnMsg(StrErrMsg, "V002", ColnEntVar, "IsParent")}
            Return {"-1", StrErrMsg}
        End Function

        ''' <summary>The branch to view is given (V013) and stored (V031).</summary>
        Public Function FnKeyvaldtn(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim StrBrId As String = ds.Tables("SAM_tBrMst").Rows(0)("BrId") & ""
            If StrBrId = "" Then Return {"0", FnMsg(StrErrMsg, "V013", ColnEntVar, "BrId")}
            If Not FnBrExists(StrUnqId, StrBrId) Then Return {"0", FnMsg(StrErrMsg, "V031", ColnEntVar, "BrId")}
            Return {"-1", StrErrMsg}
        End Function

        Private Function FnBrExists(ByVal StrUnqId As String, ByVal StrBrId As String) As Boolean
            Return objtxn.FuncExecuteDS(StrUnqId, "SELECT ""BrId"" FROM ""SAM_tBrMst"" WHERE ""BrId"" = $1", StrBrId).Tables(0).Rows.Count > 0
        End Function

        ''' <summary>The message block with the message of the code, worded with the column's caption.</summary>
        Private Function FnMsg(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal ColnEntVar() As Collection, ByVal StrColumn As String) As String
            Dim StrText As String = objTDll.FNReadResource(StrCode, objTDll.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG")
            Return objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tBrMst", StrColumn), StrText), "")
        End Function

        Public Property ScrXmlSchema As String

        Public Property ScrXmlCaption As String
    End Class
End Namespace
