Namespace DALAppropriation
    ''' <summary>Appropriation data access. The business rule screen only declares it.</summary>
    Public Class clsDALAppropriation
    End Class
End Namespace
