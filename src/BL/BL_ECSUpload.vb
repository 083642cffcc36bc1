Namespace BL_SysAdmin
    ''' <summary>Business checks of the ECS upload screen. The screen calls none.</summary>
    Public Class BL_ECSUpload
    End Class
End Namespace
