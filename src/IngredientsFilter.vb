''' <summary>
''' Presets the inherited FullTextFilter field to "Ingredients" and stores the caller's value
''' unchanged.
''' </summary>
Public Class IngredientsFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Ingredients"
        _value = value
    End Sub

End Class
