Namespace BL_SysAdmin
    ''' <summary>Business checks of the upload of TDS on other payments. The screen calls none.</summary>
    Public Class BL_TDSOthers
    End Class
End Namespace
