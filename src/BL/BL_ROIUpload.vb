Namespace BL_SysAdmin
    ''' <summary>Business checks of the rates of interest upload. The screen calls none.</summary>
    Public Class BL_ROIUpload
    End Class
End Namespace
