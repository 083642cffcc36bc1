''' <summary>Helpers the screens call without a class.</summary>
Public Module modWELNONOGEN
    ''' <summary>"Y" when the menu keeps the history of its records (SAM_tMenu.IsHistory), else "N".</summary>
    Public Function FnIsHistory(ByVal StrUnqId As String, ByVal StrScrId As String, ByVal StrMnuId As String) As String
        Dim ds As DataSet = New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncExecuteDS(StrUnqId, "SELECT ""IsHistory"" FROM ""SAM_tMenu"" WHERE ""MnuId"" = $1", StrMnuId)
        If ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0)(0) & "" = "Y" Then Return "Y"
        Return "N"
    End Function
End Module
