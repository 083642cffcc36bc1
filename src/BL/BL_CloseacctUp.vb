Namespace BL_SysAdmin
    ''' <summary>Business checks of the account closure upload screen. The screen calls none.</summary>
    Public Class BL_CloseacctUp
    End Class
End Namespace
