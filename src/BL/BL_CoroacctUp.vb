Namespace BL_SysAdmin
    ''' <summary>Business checks of the corporate account upload screen. The screen calls none.</summary>
    Public Class BL_CoroacctUp
    End Class
End Namespace
