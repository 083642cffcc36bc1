Namespace BL_SysAdmin
    ''' <summary>Business checks of the service tax upload. The screen calls none.</summary>
    Public Class BL_ServiceTax
    End Class
End Namespace
