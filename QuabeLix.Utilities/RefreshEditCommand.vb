''' <summary>
''' Runs a command and then a refresh command, both for Execute and for Unexecute. The description
''' is the edit command's.
''' </summary>
Public Class RefreshEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private ReadOnly _editCommand As IEditCommand
    Private ReadOnly _refreshCommand As IEditCommand

    Public Sub New(editCommand As IEditCommand, refreshCommand As IEditCommand)
        _editCommand = editCommand
        _refreshCommand = refreshCommand
        Me.Description = editCommand.Description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        _editCommand.Execute()
        _refreshCommand.Execute()
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        _editCommand.Unexecute()
        _refreshCommand.Unexecute()
    End Sub

End Class
