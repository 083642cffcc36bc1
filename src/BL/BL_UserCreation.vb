Namespace INTACCTS.BL
    ''' <summary>Business checks of the user creation screen. The screen sets its schema and calls none.</summary>
    Public Class BL_UserCreation
        Private _ScrXmlSchema As String

        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property
    End Class
End Namespace
