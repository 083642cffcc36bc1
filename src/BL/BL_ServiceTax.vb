Namespace BL_SysAdmin
    ''' <summary>Business checks of the ServiceTax screen. The screen calls none.</summary>
    Public Class BL_ServiceTax
    End Class
End Namespace
