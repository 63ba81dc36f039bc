''' <summary>
''' Full-text filter over the Variations field, displayed as "variations: value".
''' </summary>
Public Class VariationsFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Variations"
        _value = value
    End Sub

End Class
