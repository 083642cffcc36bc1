Namespace INTACCTS.BL
    ''' <summary>Business checks of the user creation screen. The screen sets its schema and calls none.</summary>
    Public Class BL_UserCreation

        Public Property ScrXmlSchema As String
    End Class
End Namespace
