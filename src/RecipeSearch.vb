' Keeps search results as a set of recipe IDs, starting from all of Recipe.RecipeIDs and narrowed
' by each filter in turn.
Imports QuabeLix.Database.Library

Public Class RecipeSearch

#Region " Private Variables "
    Private _recipeIDs As System.Collections.Generic.HashSet(Of Integer)
    Private _filters As New List(Of RecipeFilter)
#End Region

#Region " Constructors "
    Public Sub New()
        Refilter()
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property RecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        Get
            Return _recipeIDs
        End Get
    End Property

    Public ReadOnly Property Filters() As List(Of RecipeFilter)
        Get
            Return _filters
        End Get
    End Property
#End Region

#Region " Results "
    Public Sub AddFilter(ByVal filter As RecipeFilter)
        _filters.Add(filter)
        ' Filters only narrow, so the new one is applied to the current results without a rebuild.
        filter.Apply(_recipeIDs)
    End Sub

    Public Sub RemoveFilter(ByVal filter As RecipeFilter)
        _filters.Remove(filter)
        ' Removal may widen the results, so they are rebuilt from all recipes. Remove drops the
        ' first filter that is Equal to the argument.
        Refilter()
    End Sub

    Private Sub Refilter()
        _recipeIDs = New System.Collections.Generic.HashSet(Of Integer)
        _recipeIDs.UnionWith(Recipe.RecipeIDs)
        For Each filter As RecipeFilter In _filters
            filter.Apply(_recipeIDs)
        Next
    End Sub
#End Region

End Class
