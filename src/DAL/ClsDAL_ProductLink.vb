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
    End Class
End Namespace
