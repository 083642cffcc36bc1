Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
''' <summary>
''' Checks of the automatic posting purposes screen: whether a purpose is stored. A failed check
''' answers "0" and the message block with the check's message, named by the key's caption.
''' </summary>
Public Class BL_AutoPostDetails
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objXMLMsg As New clsXMLMessage
    ''' <summary>The record's table and its key column.</summary>
    Protected Overridable ReadOnly Property StrTbl As String = "SAM_tAutoPostDetls"
    Protected Overridable ReadOnly Property StrKeyCol As String = "Purpose"

    Public Property ScrXmlCaption As String
    Public Property ScrXmlSchema As String

    ''' <summary>"-1" when the purpose is stored, else "0" and V031.</summary>
    Public Function FnChkPurpose(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
        Return FnChk(StrUnqId, StrPurpose, StrErrMsg, StrLang, True, "V031")
    End Function

    ''' <summary>"-1" when the purpose is new, else "0" and V023.</summary>
    Public Function FnChkPurposeExist(ByVal StrUnqId As String, ByVal StrPurpose As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
        Return FnChk(StrUnqId, StrPurpose, StrErrMsg, StrLang, False, "V023")
    End Function

    Private Function FnChk(ByVal StrUnqId As String, ByVal StrKey As String, ByVal StrErrMsg As String, ByVal StrLang As String, ByVal BlnMustExist As Boolean, ByVal StrCode As String) As String()
        Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT 1 FROM """ & StrTbl & """ WHERE """ & StrKeyCol & """ = $1", StrKey)
        If (ds.Tables(0).Rows.Count > 0) = BlnMustExist Then Return {"-1", StrErrMsg}
        Dim StrCaption As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrTbl, StrKeyCol)
        Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, StrCode, "VALIDATION", clsXMLMessage.FnAssgnMsgParam(StrCaption, objTDll.FNReadResource(StrCode, StrLang, "MSG")), StrCaption)}
    End Function
End Class
