Namespace BL_SysAdmin
    ''' <summary>Business checks of the DataUpload screen. The screen calls none.</summary>
    Public Class BL_DataUpload
    End Class
End Namespace
