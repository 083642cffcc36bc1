Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_FutureMarkingUpld. The screen calls none.</summary>
    Public Class BL_FutureMarkingUpld
    End Class
End Namespace
