' Runs a full-text search over one named field through Recipe.FindRecipeIDsByFullTextSearch.
' Subclasses set _field and _value through the empty protected constructor, which leaves _label
' Nothing, so the lowercased field name labels the display text.
Imports QuabeLix.Database.Library

Public Class FullTextFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Protected _field As String
    Protected _label As String = Nothing
    Protected _value As String
#End Region

#Region " Constructors "
    Protected Sub New()
        'for inherited classes, empty
    End Sub

    Public Sub New(ByVal value As String)
        _field = "RecipeFullText"
        _label = "text"
        _value = value
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        ' For example, AuthorFilter("smith") shows "author: smith", while the public constructor
        ' here shows "text: smith".
        Return If(_label Is Nothing, _field.ToLower, _label) & ": " & _value
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return If(_label Is Nothing, _field.ToLower, _label) & ": NOT " & _value
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is FullTextFilter Then
            Dim ftf As FullTextFilter = CType(obj, FullTextFilter)
            ' Field and value compare case-insensitively, and TypeOf also accepts subclasses, so
            ' filters on the same field and text match whatever their class.
            If IsInclude = ftf.IsInclude AndAlso _field.ToLower = ftf._field.ToLower AndAlso _value.ToLower = ftf._value.ToLower Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        Return Recipe.FindRecipeIDsByFullTextSearch(_field, _value)
    End Function
#End Region

End Class
