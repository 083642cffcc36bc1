Namespace SAM.BL
    ''' <summary>
    ''' Checks of the menu time restriction screen. Each answers "-1" and an empty message block
    ''' when the check passes, else "0" and the message block to show. The user time restriction
    ''' screen (clsBLUTRestriction) runs the same checks on users.
    ''' </summary>
    Public Class clsBL_STRestriction
        Protected objDAL As SAM.DAL.clsDAL_STRestriction = New SAM.DAL.clsDAL_STRestriction
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected StrKey As String = "Menu_Id"
        Protected StrCaption As String = "Menu"

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A new record: the menu must exist (V031) and have no restriction yet (V027).</summary>
        Public Function FnChkMnuIDExists(ByVal StrKeyVal As String, ByVal StrXml As String, ByVal StrUnqId As String) As String()
            If objDAL.FnGetDescFld(StrUnqId, StrKeyVal)(0) = "0" Then Return FnFail("V031", StrCaption)
            If objDAL.FnSelHdr(StrUnqId, StrKeyVal).Tables(0).Rows.Count > 0 Then Return FnFail("V027", "")
            Return {"-1", ""}
        End Function

        ''' <summary>Each time window needs FromTime and ToTime (V013), as HH:MM with FromTime before ToTime (V002).</summary>
        Public Function FnChkTimeExist(ByVal StrXml As String) As String()
            For Each dr As DataRow In objDAL.FnGridRows(FnScreenDS(StrXml))
                Dim TsFrom, TsTo As TimeSpan
                For Each StrCol As String In {"FromTime", "ToTime"}
                    If Not dr.Table.Columns.Contains(StrCol) OrElse dr(StrCol) & "" = "" Then Return FnFail("V013", StrCol)
                Next
                If Not TimeSpan.TryParse(dr("FromTime"), TsFrom) OrElse Not TimeSpan.TryParse(dr("ToTime"), TsTo) OrElse TsFrom >= TsTo Then Return FnFail("V002", "time window " & dr("FromTime") & "-" & dr("ToTime"))
            Next
            Return {"-1", ""}
        End Function

        ''' <summary>The new-record check on the key of the screen XML.</summary>
        Public Function FnChkValidMenuBL(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            Return FnChkMnuIDExists(FnKey(StrXml), StrXml, StrUnqId)
        End Function

        ''' <summary>A stored record: the key of the screen XML must have a restriction (V017).</summary>
        Public Function FnChkValidMenuBLM(ByVal StrXml As String, ByVal StrUnqId As String) As String()
            If objDAL.FnSelHdr(StrUnqId, FnKey(StrXml)).Tables(0).Rows.Count = 0 Then Return FnFail("V017", "")
            Return {"-1", ""}
        End Function

        Protected Function FnKey(ByVal StrXml As String) As String
            Return FnScreenDS(StrXml).Tables(0).Rows(0)(StrKey) & ""
        End Function

        ''' <summary>The tables of a screen XML.</summary>
        Protected Function FnScreenDS(ByVal StrXml As String) As DataSet
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Return ds
        End Function

        Protected Function FnFail(ByVal StrCode As String, ByVal StrParam As String) As String()
            Return {"0", objXMLMsg.FuncAppendMessage("", StrCode, "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrParam, objTDll.FNReadResource(StrCode, "en-US")))}
        End Function
    End Class
End Namespace
