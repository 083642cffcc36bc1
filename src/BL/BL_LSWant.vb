Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_LSWant. The screen calls none.</summary>
    Public Class BL_LSWant
    End Class
End Namespace
