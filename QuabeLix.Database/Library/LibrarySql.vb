Namespace Library

    ''' <summary>
    ''' Statements on the library database with values bound in order to @p0, @p1, ...
    ''' (Nothing becomes NULL).
    ''' </summary>
    Friend Module LibrarySql

        Friend Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
            Using cmd = Common.LibraryDatabase.GetSqliteCommand(sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The ID that the last INSERT on the connection gave its row.
        ''' </summary>
        Friend Function LastInsertID() As Integer
            Return CInt(Common.LibraryDatabase.ExecuteScalar("SELECT last_insert_rowid()"))
        End Function

    End Module

End Namespace
