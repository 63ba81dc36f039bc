''' <summary>
''' Full-text filter over the Directions field, displayed as "directions: value".
''' </summary>
Public Class DirectionsFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Directions"
        _value = value
    End Sub

End Class
