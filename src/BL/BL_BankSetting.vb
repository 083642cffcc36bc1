''' <summary>Business checks of the bank settings screen. The screen calls none.</summary>
Public Class BL_BankSetting
End Class
