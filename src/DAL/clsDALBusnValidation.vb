''' <summary>Business validations of the marking, receipt-number and business-rule screens. The screens only declare it.</summary>
Public Class clsDALBusnValidation
End Class
