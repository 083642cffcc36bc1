Namespace BO_WELNONO
    ''' <summary>Automatic renewal. The business rule screen only declares it.</summary>
    Public Class clsAutoRenewal
    End Class
End Namespace
