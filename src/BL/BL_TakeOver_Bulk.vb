Namespace BL_SysAdmin
    ''' <summary>Business checks of the TakeOver_Bulk screen. The screen calls none.</summary>
    Public Class BL_TakeOver_Bulk
    End Class
End Namespace
