Imports TTDataAccess.FRW.TTDataAccess
Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the product link screen: the GL heads of a product (SAM_tPrdGlLnk, one row a
    ''' head, keyed by PrdId; its history SAM_tPrdGlLnk_H, one version a HistPKID), the heads being
    ''' those of SAM_tGLHeadMst. The screen sends the heads as the grid XML in
    ''' TBLCONTROL.DataGrid_GrdXml and gets them back there, one attribute-form row a head. The
    ''' record is kept as clsDAL_A_CTransferMapping_Add keeps it.
    ''' </summary>
    Public Class ClsDAL_ProductLink
        Inherits clsDAL_A_CTransferMapping_Add

        Protected Overrides ReadOnly Property StrTbl As String = "SAM_tPrdGlLnk"
        Protected Overrides ReadOnly Property StrKeyCols As String() = {"PrdId"}
        Protected Overrides ReadOnly Property StrRowCols As String() = {"GLHeadId", "HeadName", "CyId"}
        Protected Overrides ReadOnly Property BlnSrlNo As Boolean = False
        Protected Overrides ReadOnly Property StrOrder As String = """GLHeadId"""
        Protected Overrides ReadOnly Property StrGrid As String = "DataGrid_GrdXml"

        ''' <summary>"-1" and the GL head's HeadName and CyId; "0" and the message block with V002 when it is unknown.</summary>
        Public Function FnGetHeadDetails(ByVal StrUnqId As String, ByVal StrGLHeadId As String, ByVal StrErrMsg As String, ByVal StrLang As String) As String()
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrUnqId, "SELECT ""HeadName"", ""CyId"" FROM ""SAM_tGLHeadMst"" WHERE ""GLHeadId"" = $1", StrGLHeadId)
            If ds.Tables(0).Rows.Count = 0 Then Return {"0", objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objXMLMsg.FnGetMsg("V002", StrLang, "GL head " & StrGLHeadId, "", ""), "")}
            Return {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
