Namespace BL_SysAdmin
    ''' <summary>Business checks of the SweepInOut screen. The screen calls none.</summary>
    Public Class BL_SweepInOut
    End Class
End Namespace
