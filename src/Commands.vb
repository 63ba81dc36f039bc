''' <summary>
''' The program's own routed commands, bound in XAML as UI:Commands.Name.
''' </summary>
Public NotInheritable Class Commands

    ''' <summary>
    ''' Inserts a degree sign at the caret of the focused text box of the recipe editor (Ctrl+D).
    ''' </summary>
    Public Shared ReadOnly InsertDegrees As New RoutedCommand("InsertDegrees", GetType(Commands), New InputGestureCollection From {New KeyGesture(Key.D, ModifierKeys.Control)})

    Private Sub New()
    End Sub

End Class
