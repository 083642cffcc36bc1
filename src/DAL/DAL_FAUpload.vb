Namespace DAL_SysAdmin
    ''' <summary>
    ''' Data access of the fixed asset upload screen: rows AssetId, AssetDesc, BrId, PurchDt, Amount,
    ''' posted to SAM_tFAUpldDtl. The flow (value date, approval posting, rejection, the file name
    ''' check) is DAL_NachUpload's; View reports a row by AssetId.
    ''' </summary>
    Public Class DAL_FAUpload
        Inherits DAL_NachUpload

        Public Sub New()
            MyBase.New("SAM_tFAUpldDtl", "AssetId", "Amount", False, {"AssetId", "AssetDesc", "BrId", "PurchDt", "Amount"})
        End Sub
    End Class
End Namespace
