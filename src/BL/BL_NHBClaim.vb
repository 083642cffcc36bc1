Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_NHBClaim. The screen calls none.</summary>
    Public Class BL_NHBClaim
    End Class
End Namespace
