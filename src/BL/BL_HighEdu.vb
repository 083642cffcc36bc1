Namespace BL_SysAdmin
    ''' <summary>Business checks of the screen OM_HighEdu. The screen calls none.</summary>
    Public Class BL_HighEdu
    End Class
End Namespace
