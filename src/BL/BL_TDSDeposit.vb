Namespace BL_SysAdmin
    ''' <summary>Business checks of the upload of TDS on deposits. The screen calls none.</summary>
    Public Class BL_TDSDeposit
    End Class
End Namespace
