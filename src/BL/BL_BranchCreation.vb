Namespace INTACCTS.BL
    ''' <summary>Business checks of the branch setup screen. The screen sets its schema and calls none.</summary>
    Public Class BL_BranchCreation

        Public Property ScrXmlSchema As String
    End Class
End Namespace
