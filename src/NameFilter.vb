''' <summary>
''' Presets the inherited FullTextFilter field to "Name" and stores the caller's value unchanged.
''' </summary>
Public Class NameFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Name"
        _value = value
    End Sub

End Class
