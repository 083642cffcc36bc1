Imports TTDataAccess.FRW.TTDataAccess
Namespace BRValidation
    ''' <summary>Business-rule checks that screens run on a record before it is saved.</summary>
    Public Class ClsBRValidation
        Private objtxn As New DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    End Class
End Namespace
