Imports Npgsql
Namespace FRW.TTDataAccess
    ''' <summary>
    ''' Connections and transactions kept by the caller's unique key. Every instance shares them, so a
    ''' handler and the data-access classes it calls run on the same connection and transaction when
    ''' they pass the same key.
    ''' </summary>
    Public Class DAComCon
        ''' <summary>
        ''' The isolation levels under the names the screens use. PostgreSQL runs read uncommitted as
        ''' read committed.
        ''' </summary>
        Public Enum UdtTransactionLevel
            ReadCommitted = IsolationLevel.ReadCommitted
            ReadCommited = IsolationLevel.ReadCommitted
            IsolationLevel_ReadCommitted = IsolationLevel.ReadCommitted
            TTReadCommitted = IsolationLevel.ReadCommitted
            UdtRcCommitted = IsolationLevel.ReadCommitted
            eReadCommitted = IsolationLevel.ReadCommitted
            ConstTblLockNoWait = IsolationLevel.ReadCommitted
            How_ComPosting = IsolationLevel.ReadCommitted
            ReadAhead = IsolationLevel.ReadCommitted
            dalIsoLatest = IsolationLevel.ReadCommitted
            ReadUncommitted = IsolationLevel.ReadUncommitted
            ReadUncomitted = IsolationLevel.ReadUncommitted
            ReadUncommited = IsolationLevel.ReadUncommitted
            dalReadUnCommit = IsolationLevel.ReadUncommitted
            RepeatableRead = IsolationLevel.RepeatableRead
            Serializable = IsolationLevel.Serializable
            SERIALIZED = IsolationLevel.Serializable
            udtSerializable = IsolationLevel.Serializable
            Quamelix_xSerializable = IsolationLevel.Serializable
        End Enum

        Private Shared ReadOnly ColnConn As New Dictionary(Of String, NpgsqlConnection)
        Private Shared ReadOnly ColnTxn As New Dictionary(Of String, NpgsqlTransaction)

        ''' <summary>
        ''' Opens a connection under the key. Returns True when it opened one, False when the key
        ''' already had an open connection, which is then kept, or when no connection string is given.
        ''' </summary>
        Public Function FuncCreateConnection(ByVal StrUnqId As String, ByVal StrConn As String) As Boolean
            SyncLock ColnConn
                If ColnConn.ContainsKey(StrUnqId & "") OrElse String.IsNullOrEmpty(StrConn) Then Return False
                Dim objConn As New NpgsqlConnection(StrConn)
                objConn.Open()
                ColnConn(StrUnqId & "") = objConn
                Return True
            End SyncLock
        End Function

        Public Function FuncBeginTransaction(ByVal StrUnqId As String, Optional ByVal UdtLevel As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
            SyncLock ColnConn
                If ColnTxn.ContainsKey(StrUnqId & "") Then Return False
                ColnTxn(StrUnqId & "") = ColnConn(StrUnqId & "").BeginTransaction(CType(UdtLevel, IsolationLevel))
                Return True
            End SyncLock
        End Function

        ''' <summary>Commits the key's transaction; a key with none is left as it is.</summary>
        Public Function FuncCommitTransaction(ByVal StrUnqId As String) As Boolean
            Dim objTxn As NpgsqlTransaction = FuncTakeTxn(StrUnqId)
            If objTxn Is Nothing Then Return False
            objTxn.Commit()
            objTxn.Dispose()
            Return True
        End Function

        ''' <summary>Rolls back the key's transaction; a key with none is left as it is.</summary>
        Public Function FuncRollbackTransaction(ByVal StrUnqId As String) As Boolean
            Dim objTxn As NpgsqlTransaction = FuncTakeTxn(StrUnqId)
            If objTxn Is Nothing Then Return False
            If objTxn.Connection IsNot Nothing Then objTxn.Rollback()
            objTxn.Dispose()
            Return True
        End Function

        ''' <summary>Closes the key's connection. A transaction still open on it is rolled back.</summary>
        Public Function FuncCloseConnection(ByVal StrUnqId As String) As Boolean
            FuncRollbackTransaction(StrUnqId)
            SyncLock ColnConn
                If Not ColnConn.ContainsKey(StrUnqId & "") Then Return False
                ColnConn(StrUnqId & "").Dispose()
                ColnConn.Remove(StrUnqId & "")
                Return True
            End SyncLock
        End Function

        Private Function FuncTakeTxn(ByVal StrUnqId As String) As NpgsqlTransaction
            SyncLock ColnConn
                Dim objTxn As NpgsqlTransaction = Nothing
                If ColnTxn.TryGetValue(StrUnqId & "", objTxn) Then ColnTxn.Remove(StrUnqId & "")
                Return objTxn
            End SyncLock
        End Function

        ''' <summary>
        ''' A command on the key's connection and transaction. The values fill the positional
        ''' parameters $1, $2 ... in order; Nothing is sent as NULL.
        ''' </summary>
        Public Function FuncGetCommand(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As NpgsqlCommand
            Dim objCmd As NpgsqlCommand
            SyncLock ColnConn
                objCmd = New NpgsqlCommand(StrSql, ColnConn(StrUnqId & ""))
                Dim objTxn As NpgsqlTransaction = Nothing
                If ColnTxn.TryGetValue(StrUnqId & "", objTxn) Then objCmd.Transaction = objTxn
            End SyncLock
            For Each ObjValue As Object In ObjValues
                objCmd.Parameters.Add(New NpgsqlParameter With {.Value = If(ObjValue, DBNull.Value)})
            Next
            Return objCmd
        End Function

        ''' <summary>Runs the command and returns its rows as table "Table".</summary>
        Public Function FuncFillDS(ByVal objCmd As NpgsqlCommand) As DataSet
            Dim ds As New DataSet
            Using objAdp As New NpgsqlDataAdapter(objCmd)
                objAdp.Fill(ds)
            End Using
            If ds.Tables.Count = 0 Then ds.Tables.Add("Table")
            Return ds
        End Function

        Public Function FuncExecuteDS(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As DataSet
            Return FuncFillDS(FuncGetCommand(StrUnqId, StrSql, ObjValues))
        End Function

        Public Function FuncExecuteNonQuery(ByVal StrUnqId As String, ByVal StrSql As String, ByVal ParamArray ObjValues() As Object) As Integer
            Using objCmd As NpgsqlCommand = FuncGetCommand(StrUnqId, StrSql, ObjValues)
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
