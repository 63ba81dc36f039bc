''' <summary>
''' Full-text filter over the Author field, displayed as "author: value".
''' </summary>
Public Class AuthorFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Author"
        _value = value
    End Sub


End Class
