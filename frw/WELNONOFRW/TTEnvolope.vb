Namespace FRW.TTEnvolope
    ''' <summary>The envelope of a message. Screens declare it and call none of its members.</summary>
    Public Class Envolope
    End Class
End Namespace
