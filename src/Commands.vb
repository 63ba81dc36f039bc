''' <summary>
''' The program's own routed commands, bound in XAML as UI:Commands.Name.
''' </summary>
Public NotInheritable Class Commands

    ''' <summary>
    ''' Inserts a degree sign at the caret of the focused text box of the recipe editor (Ctrl+D).
    ''' </summary>
    Public Shared ReadOnly InsertDegrees As New RoutedCommand("InsertDegrees", GetType(Commands))

    ''' <summary>
    ''' Ctrl+D is bound on every text box, so that the command starts at the focused text box and
    ''' bubbles from there to the editor's command binding.
    ''' </summary>
    Shared Sub New()
        CommandManager.RegisterClassInputBinding(GetType(TextBox), New KeyBinding(InsertDegrees, Key.D, ModifierKeys.Control))
    End Sub

    Private Sub New()
    End Sub

End Class
