Namespace BL_SysAdmin
    ''' <summary>Business checks of the ROIUpload screen. The screen calls none.</summary>
    Public Class BL_ROIUpload
    End Class
End Namespace
