Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
''' <summary>
''' Checks of the payout type screen: the payout type exists, and its debit and credit products
''' (DEP_tPrdMst) and business operations (SAM_tBusnsOprtnMst) are given and known. A failed check
''' answers "0" and the message block with the check's message, named by the field's caption.
''' </summary>
Public Class clsBL_PayoutTypeEnt
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage
    Private Const StrTbl As String = "SAM_tAcctPayOutTypeEnt"

    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ''' <summary>"-1" when the payout type is stored, else "0" and V031.</summary>
    Public Function FnChkPayIDExt(ByVal StrUnqId As String, ByVal StrPayId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM """ & StrTbl & """ WHERE ""PayOutTypeID"" = $1", StrPayId)
        If ds.Tables(0).Rows.Count > 0 Then Return {"-1", StrErrMsg}
        Return {"0", FnAppendMsg(StrErrMsg, "V031", "PayOutTypeID", StrLang)}
    End Function

    ''' <summary>
    ''' Checks the debit product and operation, then the credit product and operation, in that
    ''' order: "-1", or "0" and V013 (not given) or V031 (unknown) for the first that fails.
    ''' </summary>
    Public Function FnValidate(ByVal StrUnqId As String, ByVal StrDrPrdId As String, ByVal StrDrBOId As String, ByVal StrCrPrdId As String, ByVal StrCrBOId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
        Dim StrPrdSql As String = "SELECT 1 FROM ""DEP_tPrdMst"" WHERE ""PrdID"" = $1"
        Dim StrBOSql As String = "SELECT 1 FROM ""SAM_tBusnsOprtnMst"" WHERE ""OprtnId"" = $1"
        Dim StrChecks(,) As String = {{"DrPrdID", StrDrPrdId, StrPrdSql}, {"DrBOId", StrDrBOId, StrBOSql}, {"CrPrdID", StrCrPrdId, StrPrdSql}, {"CrBOId", StrCrBOId, StrBOSql}}
        For IntI As Integer = 0 To StrChecks.GetLength(0) - 1
            If String.IsNullOrEmpty(StrChecks(IntI, 1)) Then Return {"0", FnAppendMsg(StrErrMsg, "V013", StrChecks(IntI, 0), StrLang)}
            If objtxn.FuncExecuteDS(StrUnqId, StrChecks(IntI, 2), StrChecks(IntI, 1)).Tables(0).Rows.Count = 0 Then
                Return {"0", FnAppendMsg(StrErrMsg, "V031", StrChecks(IntI, 0), StrLang)}
            End If
        Next
        Return {"-1", StrErrMsg}
    End Function

    ''' <summary>Appends the message of the code given, its mark filled with the column's caption.</summary>
    Private Function FnAppendMsg(ByVal StrErrMsg As String, ByVal StrCode As String, ByVal StrCol As String, ByVal StrLang As String) As String
        Dim StrCaption As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrTbl, StrCol)
        Return objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrCaption, objTDll.FNReadResource(StrCode, StrLang, "MSG")), StrCaption)
    End Function
End Class
