Namespace SAMCommon.DAL
    ''' <summary>Data access shared by the application administration screens. The business-operation details screen only declares it.</summary>
    Public Class DAL_SAMCommon
    End Class
End Namespace
