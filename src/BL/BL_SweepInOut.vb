Namespace BL_SysAdmin
    ''' <summary>Business checks of the sweep in and out upload. The screen calls none.</summary>
    Public Class BL_SweepInOut
    End Class
End Namespace
