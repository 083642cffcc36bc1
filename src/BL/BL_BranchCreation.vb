Namespace INTACCTS.BL
    ''' <summary>Business checks of the branch setup screen. The screen sets its schema and calls none.</summary>
    Public Class BL_BranchCreation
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
