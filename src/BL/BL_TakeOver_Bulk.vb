Namespace BL_SysAdmin
    ''' <summary>Business checks of the bulk take-over upload. The screen calls none.</summary>
    Public Class BL_TakeOver_Bulk
    End Class
End Namespace
