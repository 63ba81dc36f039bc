''' <summary>
''' Runs a command inside one database transaction, so a failure part way leaves the database as
''' it was. The in-memory caches are not restored; callers reload them after a failure.
''' </summary>
Public Class TransactionalEditCommand
    Implements IEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Private _database As SqliteDatabase
    Private _editCommand As IEditCommand

    Public Sub New(ByVal database As SqliteDatabase, ByVal editCommand As IEditCommand)
        Me.Description = editCommand.Description
        _database = database
        _editCommand = editCommand
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        InTransaction(_database, AddressOf _editCommand.Execute)
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        InTransaction(_database, AddressOf _editCommand.Unexecute)
    End Sub

End Class
