Namespace BL_SysAdmin
    ''' <summary>Business checks of the education cess upload screen. The screen calls none.</summary>
    Public Class BL_EduCess
    End Class
End Namespace
