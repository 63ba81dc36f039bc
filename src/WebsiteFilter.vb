''' <summary>
''' Full-text filter over the Website field, displayed as "website: value".
''' </summary>
Public Class WebsiteFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Website"
        _value = value
    End Sub

End Class
