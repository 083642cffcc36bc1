Namespace SAM.DAL
    ''' <summary>
    ''' Data access of the user time restriction screen: the hours in which a user may work, kept as
    ''' the menu time restrictions are (clsDAL_STRestriction), in SAM_tUsrTimeRstrct_h (keyed by
    ''' UsrId, with AllowHolidayAccess), SAM_tUsrTimeRstrctDtl and SAM_tUsrTimeRstrctHist.
    ''' </summary>
    Public Class clsDALUTRestriction
        Inherits clsDAL_STRestriction

        Public Sub New()
            StrHdr = "SAM_tUsrTimeRstrct_h"
            StrDtl = "SAM_tUsrTimeRstrctDtl"
            StrHist = "SAM_tUsrTimeRstrctHist"
            StrKey = "UsrId"
            StrHdrCols = {"AllowHolidayAccess"}
            StrDescSql = "SELECT ""UsrName"" FROM ""SAM_tUsr"" WHERE ""UsrId"" = $1"
        End Sub

        Public Function FuncSAM_sINSUTRest(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As String) As String()
            Return FuncSAM_sINSSTRest(StrUnqId, StrXml, AllowOverride)
        End Function

        Public Function FuncSAM_sUPDUTRest(ByVal StrUnqId As String, ByVal StrXml As String, ByVal AllowOverride As String) As String()
            Return FuncSAM_sUPDSTRest(StrUnqId, StrXml, AllowOverride)
        End Function

        Public Function FuncSAM_sSelUTRest(ByVal StrUnqId As String, ByVal StrUsrId As String) As String
            Return FuncSAM_sSelSTRest(StrUnqId, StrUsrId)
        End Function

        Public Function FuncSAM_sSelUTRest_VW(ByVal StrUnqId As String, ByVal StrUsrId As String) As String
            Return FuncSAM_sSelSTRest_VW(StrUnqId, StrUsrId)
        End Function

        Public Function FuncSAM_sSelUTRest_H(ByVal StrUnqId As String, ByVal StrPKID As String) As String
            Return FuncSAM_sSelSTRest_H(StrUnqId, StrPKID)
        End Function
    End Class
End Namespace
