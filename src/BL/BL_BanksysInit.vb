''' <summary>Business checks of the bank start-up screen. The screen sets its schema and captions and calls none.</summary>
Public Class BL_BanksysInit

    Public Property ScrXmlSchema As String

    Public Property ScrXmlCaption As String
End Class
