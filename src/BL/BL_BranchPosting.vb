Namespace BL_SysAdmin
    ''' <summary>Business checks of the branch posting upload screen. The screen calls none.</summary>
    Public Class BL_BranchPosting
    End Class
End Namespace
