''' <summary>
''' Undo and redo stacks of edit commands. Commands are recorded after they have been executed.
''' </summary>
Public Class UndoProvider

    Private ReadOnly _undoStack As New Stack(Of IEditCommand)
    Private ReadOnly _redoStack As New Stack(Of IEditCommand)
    ''' <summary>
    ''' True while Undo or Redo runs a command.
    ''' </summary>
    Private _running As Boolean

    ''' <summary>
    ''' Records a command that has already been executed and clears the redo stack. Ignored while
    ''' Undo or Redo runs, because some commands undo themselves through code that records a new
    ''' command.
    ''' </summary>
    Public Sub AddEditCommand(editCommand As IEditCommand)
        If _running Then Return
        _undoStack.Push(editCommand)
        _redoStack.Clear()
    End Sub

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoStack.Count > 0
        End Get
    End Property

    Public Function GetUndoDescription() As String
        Return _undoStack.Peek().Description
    End Function

    Public Function GetRedoDescription() As String
        Return _redoStack.Peek().Description
    End Function

    ''' <summary>
    ''' Unexecutes the last recorded command and moves it to the redo stack.
    ''' </summary>
    Public Sub Undo()
        Dim command = _undoStack.Pop()
        _running = True
        Try
            command.Unexecute()
        Finally
            _running = False
        End Try
        _redoStack.Push(command)
    End Sub

    ''' <summary>
    ''' Executes the last undone command again and moves it back to the undo stack.
    ''' </summary>
    Public Sub Redo()
        Dim command = _redoStack.Pop()
        _running = True
        Try
            command.Execute()
        Finally
            _running = False
        End Try
        _undoStack.Push(command)
    End Sub

End Class
