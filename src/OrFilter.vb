''' <summary>
''' Combines child filters into one whose recipe set is the union of each child's GetRecipeIDs, so
''' including it keeps recipes matching any child and excluding it removes them. The children's own
''' include or exclude modes play no part, because only GetRecipeIDs is called on them, never Apply.
''' The collection is stored as passed and enumerated on each use; an empty one gives an empty set
''' and IsValid True. Equality needs the same child count and pairwise Equals in order, without
''' comparing label, value or this filter's own mode. Display text is the label plus ": " when the
''' label is non-empty, then the value.
''' </summary>
Public Class OrFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Protected _filters As IEnumerable(Of RecipeFilter)
    Protected _label As String
    Protected _value As String
#End Region

#Region " Constructors "
    Public Sub New(ByVal label As String, ByVal value As String, ByVal ParamArray filters() As RecipeFilter)
        _label = label
        _value = value
        _filters = filters
    End Sub

    Public Sub New(ByVal value As String, ByVal ParamArray filters() As RecipeFilter)
        _value = value
        _filters = filters
    End Sub

    Public Sub New(ByVal label As String, ByVal value As String, ByVal filters As IEnumerable(Of RecipeFilter))
        _label = label
        _value = value
        _filters = filters
    End Sub

    Public Sub New(ByVal value As String, ByVal filters As IEnumerable(Of RecipeFilter))
        _value = value
        _filters = filters
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return If(_label IsNot Nothing AndAlso _label.Length > 0, _label & ": ", "") & _value
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return If(_label IsNot Nothing AndAlso _label.Length > 0, _label & ": ", "") & "NOT " & _value
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is OrFilter Then
            Dim other As OrFilter = CType(obj, OrFilter)
            If _filters.Count = other._filters.Count Then
                Dim i As Integer = 0
                While i < _filters.Count
                    If Not _filters.ElementAtOrDefault(i).Equals(other._filters.ElementAtOrDefault(i)) Then Return False
                    i += 1
                End While
                Return True
            End If
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        Dim recipeIDs As New System.Collections.Generic.HashSet(Of Integer)
        For Each filter As RecipeFilter In _filters
            recipeIDs.UnionWith(filter.GetRecipeIDs)
        Next
        Return recipeIDs
    End Function

    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            For Each filter As RecipeFilter In _filters
                If Not filter.IsValid Then Return False
            Next
            Return True
        End Get
    End Property
#End Region

End Class
