Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_NachUpload. The screen calls none.</summary>
    Public Class BL_NachUpload
    End Class
End Namespace
