Namespace BL_SysAdmin
    ''' <summary>Business checks of the TDSDeposit screen. The screen calls none.</summary>
    Public Class BL_TDSDeposit
    End Class
End Namespace
