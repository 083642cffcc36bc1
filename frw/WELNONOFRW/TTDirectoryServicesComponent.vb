Namespace FRW.TTDirectoryServices
    ''' <summary>Directory services component. Screens declare it and call none of its members.</summary>
    Public Class TTDirectoryServicesComponent
    End Class
End Namespace
