Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_Micrupload. The screen calls none.</summary>
    Public Class BL_Micrupload
    End Class
End Namespace
