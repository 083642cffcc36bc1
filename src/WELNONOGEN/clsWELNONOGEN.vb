Namespace WELNONOGEN
    ''' <summary>
    ''' Entity-variable values read and changed by name (any case). The variables are the pair of
    ''' Collections that clsXMLMessage.FuncGetXMLString fills: element 0 the names, element 1 the
    ''' values, both keyed by name.
    ''' </summary>
    Public Class clsWELNONOGEN
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        Public Function FnRtnEntColValue(ByVal ColnEntVar As Collection(), ByVal StrName As String) As String
            Return objTDll.FnRtnEntColValue(ColnEntVar, StrName)
        End Function

        ''' <summary>Sets a variable in its place, or adds it at the end when the request had none.</summary>
        Public Function FnChngEntColValues(ByRef ColnEntVar As Collection(), ByVal StrName As String, ByVal ObjValue As Object) As Boolean
            If Not ColnEntVar(1).Contains(StrName) Then
                ColnEntVar(0).Add(StrName, StrName)
                ColnEntVar(1).Add(ObjValue, StrName)
                Return True
            End If
            Dim IntPos As Integer = 1
            While String.Compare(ColnEntVar(0)(IntPos), StrName, True) <> 0
                IntPos += 1
            End While
            ColnEntVar(1).Remove(StrName)
            If IntPos > ColnEntVar(1).Count Then
                ColnEntVar(1).Add(ObjValue, StrName)
            Else
                ColnEntVar(1).Add(ObjValue, StrName, IntPos)
            End If
            Return True
        End Function
    End Class
End Namespace
