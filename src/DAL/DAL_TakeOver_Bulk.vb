Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the bulk take-over of loans from other banks: rows RowNumber, Acctid (the key),
    ''' FromBank and Amount, posted to SAM_tTakeOverUpldDtl; a row needs the bank it comes from, and
    ''' the value date is not after the business date (a loan is taken over once paid out). The flow
    ''' is DAL_ROIUpload's.
    ''' </summary>
    Public Class DAL_TakeOver_Bulk
        Inherits DAL_ROIUpload

        Public Sub New()
            MyBase.New("SAM_tTakeOverUpldDtl", {"RowNumber text", "Acctid text", "FromBank text", "Amount numeric"}, "Acctid", "Amount", "trim(""FromBank"") = ''", """BussDt""::date >= $1::date")
        End Sub
    End Class
End Namespace
