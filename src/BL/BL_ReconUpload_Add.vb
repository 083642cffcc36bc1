Namespace BL_SysAdmin
    ''' <summary>Business checks of the reconciliation upload. The screen calls none.</summary>
    Public Class BL_ReconUpload_Add
    End Class
End Namespace
