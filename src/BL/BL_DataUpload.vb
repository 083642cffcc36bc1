Namespace BL_SysAdmin
    ''' <summary>Business checks of the bulk and data upload screens, which call none.</summary>
    Public Class BL_DataUpload
    End Class
End Namespace
