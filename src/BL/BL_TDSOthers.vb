Namespace BL_SysAdmin
    ''' <summary>Business checks of the TDSOthers screen. The screen calls none.</summary>
    Public Class BL_TDSOthers
    End Class
End Namespace
