Namespace SAM.BL
    ''' <summary>Checks of the user leave unblock screen: those of the leave block screen, on the same row.</summary>
    Public Class clsBL_UserLeaveUnBlock
        Inherits clsBL_UserLeaveBlock
    End Class
End Namespace
