Namespace SAM.BL
    ''' <summary>Checks of the business operations master: the operation key, new or existing, and its heads.</summary>
    Public Class clsBL_BusOprMaster
        Private objdal As New DAL.clsDAL_BusOprMaster
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A new operation (save): "0" and V013 when OprtnId is empty or V027 when it exists, else "-1".</summary>
        Public Function FnOprIdchk(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkOprtn(StrUnqId, StrXml, True)
        End Function

        ''' <summary>
        ''' A fetch: for a new entry (tag N) as FnOprIdchk; otherwise "0" and V013 when OprtnId is
        ''' empty or V017 when there is no such operation, and for a view (tag V) P019 when it is not
        ''' yet approved. "-1" when the screen may go on.
        ''' </summary>
        Public Function FnChkExists(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, "")
            Dim StrTag As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim StrRet() As String = FnChkOprtn(StrUnqId, StrXml, StrTag = "N")
            If StrRet(0) = "0" OrElse StrTag <> "V" Then Return StrRet
            If objTDll.FnXMLToDS(objdal.FuncGetOprStatus(StrUnqId, ds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnId") & "")(1)).Tables(0).Rows(0)("Approve") & "" = "Y" Then Return StrRet
            Return {"0", objXMLMsg.FuncAppendMessage(StrRet(1), "P019", "Validation", objTDll.FNReadResource("P019", objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), "MSG"), "")}
        End Function

        ''' <summary>The screen's DataSet XML: "0" and V013 when the operation has no head (OperationDetails_GrdXml), else "-1".</summary>
        Public Function FnGridvalidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim dsGrd As DataSet = objTDll.FnXMLToDS(objTDll.FnXMLToDS(StrXml).Tables("TBLCONTROL").Rows(0)("OperationDetails_GrdXml") & "")
            If dsGrd.Tables.Count = 0 OrElse Not dsGrd.Tables(0).Rows.Cast(Of DataRow).Any(Function(drGrd) drGrd.Table.Columns.Contains("HeadName") AndAlso drGrd("HeadName") & "" <> "") Then
                Return {"0", objXMLMsg.FuncAppendMessage("", "V013", "Validation", objXMLMsg.FnGetMsg("V013", "en-US", "HeadName", "", ""), "")}
            End If
            Return {"-1", ""}
        End Function

        ''' <summary>OprtnId given (V013), and free for a new operation (V027) or there for an old one (V017).</summary>
        Private Function FnChkOprtn(ByVal StrUnqId As String, ByVal StrXml As String, ByVal BlnNew As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim StrErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(StrXml, ColnEntVar, ds, StrErrMsg)
            Dim StrLang As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            Dim StrOprtnId As String = ds.Tables("SAM_tBusnsOprtnMst").Rows(0)("OprtnId") & ""
            If StrOprtnId.Trim = "" Then
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V013", "Validation", objXMLMsg.FnGetMsg("V013", StrLang, "OprtnId", "", ""), "")}
            End If
            If (objdal.FuncGetOprStatus(StrUnqId, StrOprtnId)(0) = "-1") = BlnNew Then
                Dim StrCode As String = If(BlnNew, "V027", "V017")
                Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "Validation", objTDll.FNReadResource(StrCode, StrLang, "MSG"), "")}
            End If
            Return {"-1", StrErrMsg}
        End Function
    End Class
End Namespace
