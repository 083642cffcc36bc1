Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_FAUpload. The screen calls none.</summary>
    Public Class BL_FAUpload
    End Class
End Namespace
