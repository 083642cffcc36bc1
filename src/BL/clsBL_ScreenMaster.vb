Namespace SAM.BL
    ''' <summary>Checks of the screen master: the screen key (the menu screen's key checks) given, free for a new screen, approved for a view.</summary>
    Public Class clsBL_ScreenMaster
        Inherits CLsBL_MenuMaster
        Private objdal As New DAL.clsDAL_ScreenMaster

        Protected Overrides ReadOnly Property StrKeyTbl As String = "SAM_tScrMst"
        Protected Overrides ReadOnly Property StrKeyCol As String = "ScrId"

        Protected Overrides Function FnStatus(ByVal StrUnqId As String, ByVal dr As DataRow) As String()
            Return objdal.FuncGetScreenStatus(StrUnqId, dr("ScrId") & "")
        End Function

        ''' <summary>"0" and V013 when ScrId is empty, else "-1".</summary>
        Public Function FnKeyvaldtn(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkGiven(StrXml)
        End Function

        ''' <summary>A new screen: "0" and V013 when ScrId is empty or V027 when the screen exists, else "-1".</summary>
        Public Function FnChkScreen(ByVal StrUnqId As String, ByVal StrXml As String) As String()
            Return FnChkKey(StrUnqId, StrXml, True)
        End Function
    End Class
End Namespace
