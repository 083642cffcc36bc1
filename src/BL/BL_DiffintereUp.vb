Namespace BL_SysAdmin
    ''' <summary>Business checks of the interest difference upload screen. The screen calls none.</summary>
    Public Class BL_DiffintereUp
    End Class
End Namespace
