''' <summary>
''' Full-text filter over the Source field, displayed as "source: value".
''' </summary>
Public Class SourceFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Source"
        _value = value
    End Sub

End Class
