Namespace DB

    ''' <summary>
    ''' One open SQLite connection. Commands join the open transaction, if any; nested
    ''' BeginTransaction calls only count, so a data method that wants atomicity can run inside a
    ''' caller's transaction.
    ''' </summary>
    Public Class SqliteDatabase

        Private _connection As SQLiteConnection
        Private _transaction As SQLiteTransaction
        Private _transactionDepth As Integer

        ''' <summary>
        ''' Opens the database file, creating it from the embedded script when it is absent.
        ''' </summary>
        Public Sub New(ByVal filename As String, ByVal scriptName As String)
            Dim isNew = Not File.Exists(filename)
            _connection = New SQLiteConnection("Data Source=" & filename)
            _connection.Open()
            If isNew Then
                Using stream = GetType(SqliteDatabase).Assembly.GetManifestResourceStream(scriptName)
                    Using reader As New StreamReader(stream)
                        ExecuteNonQuery(reader.ReadToEnd())
                    End Using
                End Using
            End If
        End Sub

        Public Function ExecuteNonQuery(ByVal sql As String) As Integer
            Using cmd = GetSqliteCommand(sql)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteNonQuery(ByVal sql As String, ByVal parameters As IEnumerable(Of SQLiteParameter)) As Integer
            Using cmd = GetSqliteCommand(sql)
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Runs a query and returns the first column of the first row, or Nothing. Values are
        ''' bound in order to @p0, @p1, ...
        ''' </summary>
        Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd = GetSqliteCommand(sql, values)
                Dim result = cmd.ExecuteScalar()
                Return If(TypeOf result Is DBNull, Nothing, result)
            End Using
        End Function

        ''' <summary>
        ''' Returns a command on the connection, in the open transaction if any, with the values
        ''' bound to @p0, @p1, ... The caller disposes it.
        ''' </summary>
        Public Function GetSqliteCommand(ByVal sql As String, ByVal ParamArray values() As Object) As SQLiteCommand
            Dim cmd = New SQLiteCommand(sql, _connection)
            If _transaction IsNot Nothing Then
                cmd.Transaction = _transaction
            End If
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Sub BeginTransaction()
            If _transactionDepth = 0 Then
                _transaction = _connection.BeginTransaction()
            End If
            _transactionDepth += 1
        End Sub

        Public Sub CommitTransaction()
            _transactionDepth -= 1
            If _transactionDepth = 0 Then
                _transaction.Commit()
                _transaction.Dispose()
                _transaction = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Rolls back the whole transaction, whatever the nesting depth.
        ''' </summary>
        Public Sub RollbackTransaction()
            If _transaction IsNot Nothing Then
                _transaction.Rollback()
                _transaction.Dispose()
                _transaction = Nothing
            End If
            _transactionDepth = 0
        End Sub

        Public Sub Close()
            _connection.Close()
            _connection.Dispose()
        End Sub

    End Class

End Namespace
