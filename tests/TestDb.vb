' The screens share connections by key (user, menu, time), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The tests' way to the database and to the screens' XML.</summary>
Public Module TestDb
    ''' <summary>A suffix that keeps one run's keys apart from an earlier run's.</summary>
    Public ReadOnly StrRun As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>Runs SQL with the values as $1, $2 ... on a connection of its own; answers the first cell.</summary>
    Public Function FnSql(ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As Object
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim StrKey As String = Guid.NewGuid().ToString
        objtxn.FuncCreateConnection(StrKey, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr)
        Try
            Dim ds As DataSet = objtxn.FuncExecuteDS(StrKey, StrSql, ObjValues)
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0).Rows(0)(0)
        Finally
            objtxn.FuncCloseConnection(StrKey)
        End Try
    End Function

    ''' <summary>A screen request: the screen's rows (already XML) and the entity variables given as name, value pairs.</summary>
    Public Function FnReq(ByVal StrRows As String, ByVal ParamArray StrEnt() As String) As String
        Dim StrXml As String = "<DETAIL>" & StrRows & "<ENTVAR>"
        For IntI As Integer = 0 To StrEnt.Length - 1 Step 2
            StrXml &= "<" & StrEnt(IntI) & ">" & StrEnt(IntI + 1) & "</" & StrEnt(IntI) & ">"
        Next
        Return StrXml & "</ENTVAR></DETAIL>"
    End Function

    ''' <summary>The codes of the messages in an answer, joined by ",".</summary>
    Public Function FnMsgCodes(ByVal StrAnswer As String) As String
        Dim objDoc As New Xml.XmlDocument
        objDoc.LoadXml(StrAnswer)
        Return String.Join(",", objDoc.SelectNodes("//ERRMSG/MSG/CODE").Cast(Of Xml.XmlNode).Select(Function(objN) objN.InnerText))
    End Function
End Module
