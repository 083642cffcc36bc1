Imports TTDataAccess.FRW.TTDataAccess
''' <summary>Addresses of branches, customers and other entities, kept by purpose and key.</summary>
Public Class DAL_Address
    Private objtxn As New DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

End Class
