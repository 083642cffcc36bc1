Namespace BL_SysAdmin
    ''' <summary>Business checks of the bank statement upload screen. The screen calls none.</summary>
    Public Class BL_BRSUpload
    End Class
End Namespace
