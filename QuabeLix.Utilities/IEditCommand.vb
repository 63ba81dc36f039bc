''' <summary>
''' An action that can be undone and redone. Callers run Execute themselves and then record the
''' command on an UndoProvider.
''' </summary>
Public Interface IEditCommand

    ''' <summary>
    ''' Text for the Undo and Redo menu items.
    ''' </summary>
    Property Description As String

    Sub Execute()
    Sub Unexecute()

End Interface
