''' <summary>
''' Runs work inside a transaction: committed when the work succeeds, rolled back as a whole when
''' it throws. Inside a caller's transaction the Begin and Commit only count, so the work joins it.
''' </summary>
Friend Module DatabaseTransaction

    Friend Sub InTransaction(ByVal database As SqliteDatabase, ByVal work As Action)
        database.BeginTransaction()
        Try
            work()
        Catch
            database.RollbackTransaction()
            Throw
        End Try
        database.CommitTransaction()
    End Sub

End Module
