''' <summary>
''' A command made of two functions on a state object: executeFunction redoes the action and
''' unexecuteFunction undoes it. Each returns the state to keep for the next call.
''' </summary>
Public Class EditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private _state As Object
    Private ReadOnly _executeFunction As Func(Of Object, Object)
    Private ReadOnly _unexecuteFunction As Func(Of Object, Object)

    Public Sub New(state As Object, description As String, executeFunction As Func(Of Object, Object), unexecuteFunction As Func(Of Object, Object))
        _state = state
        Me.Description = description
        _executeFunction = executeFunction
        _unexecuteFunction = unexecuteFunction
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        _state = _executeFunction(_state)
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        _state = _unexecuteFunction(_state)
    End Sub

End Class
