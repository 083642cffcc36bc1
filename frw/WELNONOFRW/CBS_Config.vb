Namespace FRW.CBS_Config
    ''' <summary>Configuration: the database connection string.</summary>
    Public Class CBS_Config
        ''' <summary>
        ''' The connection string from the WELNONO_CNSTR environment variable, or the PostgreSQL
        ''' database "welnono" on this machine when it is not set.
        ''' </summary>
        Public Function GetCnStr() As String
            Dim StrCnStr As String = Environment.GetEnvironmentVariable("WELNONO_CNSTR")
            If String.IsNullOrEmpty(StrCnStr) Then StrCnStr = "Host=localhost;Port=5432;Database=welnono;Username=postgres;Password=postgres"
            Return StrCnStr
        End Function
    End Class
End Namespace
