Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the upload of TDS on deposits: rows RowNumber, GLHeadId, AcctId (which a row
    ''' needs) and TDSAmt, posted to SAM_tTDSDepUpldDtl. The flow is DAL_ServiceTax's.
    ''' </summary>
    Public Class DAL_TDSDeposit
        Inherits DAL_ServiceTax

        Public Sub New()
            MyBase.New("SAM_tTDSDepUpldDtl", {"RowNumber text", "GLHeadId text", "AcctId text", "TDSAmt numeric"}, "TDSAmt", "trim(""AcctId"") = ''")
        End Sub
    End Class
End Namespace
