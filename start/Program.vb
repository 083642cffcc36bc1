''' <summary>
''' The start: does the web tier's part and no more. It creates the screen handler named by its
''' short name, calls the named call with the arguments given (an argument @file stands for the
''' text of that file, the request XML), and prints the status and the answer XML.
'''   WELNONOStart OM_BankSetting FnFetchFrmDB @request.xml false
''' </summary>
Module Program
    Function Main(ByVal StrArgs() As String) As Integer
        If StrArgs.Length < 2 Then
            Console.Error.WriteLine("usage: WELNONOStart OM_Class Call [argument | @file] ...")
            Return 2
        End If
        Dim objType As Type = GetType(WELNONO.OM_BankSetting).Assembly.GetTypes().FirstOrDefault(Function(objT) String.Equals(objT.Name, StrArgs(0), StringComparison.OrdinalIgnoreCase))
        Dim objMethod As MethodInfo = objType?.GetMethods().FirstOrDefault(Function(objM) String.Equals(objM.Name, StrArgs(1), StringComparison.OrdinalIgnoreCase) AndAlso objM.GetParameters.Length >= StrArgs.Length - 2)
        If objMethod Is Nothing Then
            Console.Error.WriteLine("no call " & StrArgs(1) & " on " & StrArgs(0))
            Return 2
        End If
        Dim objPars() As ParameterInfo = objMethod.GetParameters
        Dim ObjValues(objPars.Length - 1) As Object
        For IntI As Integer = 0 To objPars.Length - 1
            If IntI + 2 < StrArgs.Length Then
                Dim StrArg As String = StrArgs(IntI + 2)
                If StrArg.StartsWith("@") Then StrArg = File.ReadAllText(StrArg.Substring(1))
                ObjValues(IntI) = If(objPars(IntI).ParameterType = GetType(Object), StrArg, Convert.ChangeType(StrArg, objPars(IntI).ParameterType))
            Else
                ObjValues(IntI) = objPars(IntI).DefaultValue
            End If
        Next
        Dim ObjResult As Object
        Try
            ObjResult = objMethod.Invoke(Activator.CreateInstance(objType), ObjValues)
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException.ToString)
            Return 1
        End Try
        If TypeOf ObjResult Is String() Then
            Console.WriteLine("STATUS " & ObjResult(0))
            Console.WriteLine(ObjResult(1))
        Else
            Console.WriteLine(ObjResult)
        End If
        Return 0
    End Function
End Module
