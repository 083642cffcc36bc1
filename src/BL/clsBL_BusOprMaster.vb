Namespace SAM.BL
    ''' <summary>Checks of the business operations master: the operation key (the menu screen's key checks), new or existing, and its heads.</summary>
    Public Class clsBL_BusOprMaster
        Inherits CLsBL_MenuMaster
        Private objdal As New DAL.clsDAL_BusOprMaster

        Protected Overrides ReadOnly Property StrKeyTbl As String = "SAM_tBusnsOprtnMst"
        Protected Overrides ReadOnly Property StrKeyCol As String = "OprtnId"

        Protected Overrides Function FnStatus(ByVal StrUnqId As String, ByVal dr As DataRow) As String()
            Return objdal.FuncGetOprStatus(StrUnqId, dr("OprtnId") & "")
        End Function

        ''' <summary>A new operation (save): "0" and V013 when OprtnId is empty or V027 when it exists, else "-1".</summary>
        Public Function FnOprIdchk(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkKey(StrUnqId, StrXml, True)
        End Function

        ''' <summary>
        ''' A fetch: for a new entry (tag N) as FnOprIdchk; otherwise "0" and V013 when OprtnId is
        ''' empty or V017 when there is no such operation, and for a view (tag V) P019 when it is not
        ''' yet approved. "-1" when the screen may go on.
        ''' </summary>
        Public Function FnChkExists(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing, StrErrMsg As String = Nothing
            FnKeyRow(StrXml, ColnEntVar, StrErrMsg)
            Dim StrTag As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            Dim StrRet() As String = FnChkKey(StrUnqId, StrXml, StrTag = "N")
            If StrRet(0) = "0" OrElse StrTag <> "V" Then Return StrRet
            Return FnViewRecordValidation(StrUnqId, StrXml)
        End Function

        ''' <summary>The screen's DataSet XML: "0" and V013 when the operation has no head (OperationDetails_GrdXml), else "-1".</summary>
        Public Function FnGridvalidation(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Dim dsGrd As DataSet = objTDll.FnXMLToDS(objTDll.FnXMLToDS(StrXml).Tables("TBLCONTROL").Rows(0)("OperationDetails_GrdXml") & "")
            If dsGrd.Tables.Count = 0 OrElse Not dsGrd.Tables(0).Rows.Cast(Of DataRow).Any(Function(drGrd) drGrd.Table.Columns.Contains("HeadName") AndAlso drGrd("HeadName") & "" <> "") Then
                Return FnChkFail("", "V013", "en-US", "HeadName")
            End If
            Return {"-1", ""}
        End Function
    End Class
End Namespace
