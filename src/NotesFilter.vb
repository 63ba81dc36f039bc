''' <summary>
''' Presets the inherited FullTextFilter field to "Notes" and stores the caller's value unchanged.
''' </summary>
Public Class NotesFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Notes"
        _value = value
    End Sub

End Class
