Imports TTDataAccess.FRW.TTDataAccess
Namespace DAL_WELNONO
    ''' <summary>List items by purpose and the record status entity variable.</summary>
    Public Class clsWELNONO
        Private objtxn As New DAComCon
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objBSyGen As New WELNONOGEN.clsWELNONOGEN

        ''' <summary>Nothing to set up: each call takes its connection from DAComCon by key.</summary>
        Public Sub FuncInitComp()
        End Sub

        ''' <summary>
        ''' The rows of the list named by the purpose: the query kept for it in SAM_tListItem, run
        ''' with the values given bound to the parameter names given (@name in the query). A key with
        ''' no open connection gets one for this call alone.
        ''' </summary>
        Public Function FnRtnListItem(ByVal StrUnqId As String, ByVal StrPurpose As String, Optional ByVal ObjValues As Object = Nothing, Optional ByVal ObjNames As Object = Nothing) As DataSet
            Dim BlnOwn As Boolean = objtxn.FuncCreateConnection(StrUnqId, objBConfg.GetCnStr)
            Try
                Dim dsQry As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""QryText"" FROM ""SAM_tListItem"" WHERE ""Purpose"" = $1", StrPurpose)
                If dsQry.Tables(0).Rows.Count = 0 Then Return New DataSet
                Dim objCmd As Npgsql.NpgsqlCommand = objtxn.FuncGetCommand(StrUnqId, dsQry.Tables(0).Rows(0)(0))
                If ObjNames IsNot Nothing Then
                    Dim LstValues As New List(Of Object)
                    For Each ObjValue As Object In ObjValues
                        LstValues.Add(ObjValue)
                    Next
                    For Each ObjName As Object In ObjNames
                        objCmd.Parameters.AddWithValue(CStr(ObjName), If(LstValues(objCmd.Parameters.Count), DBNull.Value))
                    Next
                End If
                Return objtxn.FuncFillDS(objCmd)
            Finally
                If BlnOwn Then objtxn.FuncCloseConnection(StrUnqId)
            End Try
        End Function

        ''' <summary>
        ''' Sets evRecStatus: "U" while the record has a change awaiting approval, else "A".
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal StrUnqId As String, ByVal StrLang As String, ByVal StrMnuId As String, ByVal StrTblVal As String, ByRef ColnEntVar As Collection(), ByVal StrMode As String, ByVal StrBrId As String, Optional ByVal StrRecSend As String = "N", Optional ByVal StrHSNpk As String = "N") As Boolean
            Dim StrStatus As String = If(objuna.FnFetchFrmUnAuth(StrUnqId, StrMnuId, StrTblVal, StrBrId)(0) = "-1", "U", "A")
            Return objBSyGen.FnChngEntColValues(ColnEntVar, "evRecStatus", StrStatus)
        End Function
    End Class
End Namespace
