Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the business operations master: the operations (SAM_tBusnsOprtnMst, keyed
    ''' OprtnId), their heads (SAM_tBusnsOprtnDetls) and settlement options (SAM_tBusnsSetlmntOptns).
    ''' </summary>
    Public Class clsDAL_BusOprMaster
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        Public Property ScrXmlSchema As String

        ''' <summary>"-1" and the operation's SendToEdit, LstModBy, LstModDt and Approve when it exists, else "0".</summary>
        Public Function FuncGetOprStatus(ByVal StrUnqId As String, ByVal StrOprtnId As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""SendtoEdit"" AS ""SendToEdit"", ""LstModBy"", ""LstModDt"", ""Approve"" FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1", StrOprtnId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", ""}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
