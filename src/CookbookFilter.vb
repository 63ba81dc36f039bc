' Full-text filter over the Cookbook field, displayed as "cookbook: value".
Imports QuabeLix.Database.Library

Public Class CookbookFilter
    Inherits FullTextFilter

    Public Sub New(ByVal value As String)
        _field = "Cookbook"
        _value = value
    End Sub

End Class
