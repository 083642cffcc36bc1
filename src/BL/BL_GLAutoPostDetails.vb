''' <summary>Checks of the GL automatic posting screen: whether a clearing option's record is stored.</summary>
Public Class BL_GLAutoPostDetails
    Inherits BL_AutoPostDetails

    Protected Overrides ReadOnly Property StrTbl As String = "SAM_tGLAutoPostDetls"
    Protected Overrides ReadOnly Property StrKeyCol As String = "Option"
End Class
