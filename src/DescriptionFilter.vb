''' <summary>
''' Full-text filter over the Description field, displayed as "description: value".
''' </summary>
Public Class DescriptionFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Description"
        _value = value
    End Sub


End Class
