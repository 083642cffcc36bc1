Namespace BO_WELNONO
    ''' <summary>The interest routine. The business rule screen only declares it.</summary>
    Public Class clsIRC_IntRoutine
    End Class
End Namespace
