''' <summary>
''' Several commands as one: Execute runs them in list order, Unexecute in reverse order.
''' </summary>
Public Class MultiEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private ReadOnly _editCommands As List(Of IEditCommand)

    Public Sub New(editCommands As IEnumerable(Of IEditCommand), description As String)
        ' The sequence is copied once, so later changes to the caller's collection do not change
        ' what runs. An empty sequence makes both methods do nothing.
        _editCommands = New List(Of IEditCommand)(editCommands)
        Me.Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        For Each editCommand As IEditCommand In _editCommands
            editCommand.Execute()
        Next
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        ' Later commands are undone first, so each Unexecute meets the state its own Execute left.
        ' An exception stops the loop with earlier commands still applied.
        For i = _editCommands.Count - 1 To 0 Step -1
            _editCommands(i).Unexecute()
        Next
    End Sub

End Class
