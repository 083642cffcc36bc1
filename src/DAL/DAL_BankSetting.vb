Imports TTDataAccess.FRW.TTDataAccess
''' <summary>Data access of the bank settings screen: table SAM_tBanksysInit.</summary>
Public Class DAL_BankSetting
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>"-1" and the bank's row as table "Table" when a bank has the name and business date given, else "0".</summary>
    Public Function FnFetchRec(ByVal StrUnqId As String, ByVal StrBnkName As String, ByVal StrBussDt As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT * FROM ""SAM_tBanksysInit"" WHERE ""BnkName"" = $1 AND ""BussDt"" = $2", StrBnkName, StrBussDt)
        Return {If(ds.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(ds)}
    End Function

    ''' <summary>
    ''' Saves the settings of the SAM_tBanksysInit row of the screen XML to the bank of the same
    ''' name: "-1" when a bank was updated, else "0".
    ''' </summary>
    Public Function FnsUpdateBankSetting(ByVal StrXml As String, ByVal StrUnqId As String) As String()
        Dim dr As DataRow = objTDll.FnXMLToDS(StrXml).Tables("SAM_tBanksysInit").Rows(0)
        Dim IntRows As Integer = objtxn.FuncExecuteNonQuery(StrUnqId, "UPDATE ""SAM_tBanksysInit"" SET ""PrdDescr"" = $2, ""VerNo"" = $3, ""RevisionNo"" = $4, ""BnkCurr"" = $5, ""CmpName"" = $6, ""CurrRndFormat"" = $7, ""IsDenmReq"" = $8 WHERE ""BnkName"" = $1",
                                                           dr("BnkName"), dr("PrdDescr"), dr("VerNo"), dr("RevisionNo"), dr("BnkCurr"), dr("CmpName"), dr("CurrRndFormat"), dr("IsDenmReq"))
        Return {If(IntRows > 0, "-1", "0"), ""}
    End Function
End Class
