''' <summary>Business checks of the bank start-up screen. The screen sets its schema and captions and calls none.</summary>
Public Class BL_BanksysInit
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
