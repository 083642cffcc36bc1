Namespace DAL_SysAdmin
    ''' <summary>Data access of the bulk and data upload screens, which call none.</summary>
    Public Class DAL_DataUpload
    End Class
End Namespace
