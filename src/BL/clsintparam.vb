Namespace BO_WELNONO
    ''' <summary>Interest parameters. The business rule screen only declares it.</summary>
    Public Class clsintparam
    End Class
End Namespace
