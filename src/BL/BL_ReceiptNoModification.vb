''' <summary>Checks of the receipt-number screen: those of the marking screen, on the same record.</summary>
Public Class BL_ReceiptNoModification
    Inherits BL_FMarking
End Class
