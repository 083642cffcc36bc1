Namespace SAM.DAL
    ''' <summary>Data access of the audit view screen. The screen only declares it.</summary>
    Public Class clsDAL_SAMAuditView
    End Class
End Namespace
