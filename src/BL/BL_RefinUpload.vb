Namespace BL_SysAdmin
    ''' <summary>Business checks of the RefinUpload screen. The screen calls none.</summary>
    Public Class BL_RefinUpload
    End Class
End Namespace
