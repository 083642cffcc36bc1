Namespace BL_SysAdmin
    ''' <summary>Business checks of the refinance upload. The screen calls none.</summary>
    Public Class BL_RefinUpload
    End Class
End Namespace
