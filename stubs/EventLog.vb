' Stand-in for the Windows event log (System.Diagnostics.EventLog), which a Linux host does not
' have: an entry goes to the trace listeners, under its source.
Namespace Global.System.Diagnostics
    Public Class EventLog
        Public Shared Sub WriteEntry(ByVal StrSource As String, ByVal StrMessage As String)
            Trace.WriteLine(StrMessage, StrSource)
        End Sub
    End Class
End Namespace
