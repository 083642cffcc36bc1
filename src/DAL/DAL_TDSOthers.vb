Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the upload of TDS on other payments: rows RowNumber, GLHeadId, PartyName (which
    ''' a row needs) and TDSAmt, posted to SAM_tTDSOthUpldDtl. The flow is DAL_ServiceTax's.
    ''' </summary>
    Public Class DAL_TDSOthers
        Inherits DAL_ServiceTax

        Public Sub New()
            MyBase.New("SAM_tTDSOthUpldDtl", {"RowNumber text", "GLHeadId text", "PartyName text", "TDSAmt numeric"}, "TDSAmt", "trim(""PartyName"") = ''")
        End Sub
    End Class
End Namespace
