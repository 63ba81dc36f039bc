' Narrows recipe results to those filed under a lexicon category or under any category ID yielded
' by Category.Descendants for it. Display text comes from the category's name, and equality is
' decided by category ID and include mode.
Imports QuabeLix.Database.Lexicon

Public Class CategoryFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _categoryID As Integer
#End Region

#Region " Constructors "
    Public Sub New(ByVal categoryID As Integer)
        _categoryID = categoryID
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "category: " & Category.Categories.Item(_categoryID).Name
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "category: NOT " & Category.Categories.Item(_categoryID).Name
    End Function
#End Region

#Region " IsEqual "
    ''' <summary>
    ''' Equal only to another CategoryFilter with the same category ID and the same include or
    ''' exclude mode.
    ''' </summary>
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is CategoryFilter Then
            Dim cf As CategoryFilter = CType(obj, CategoryFilter)
            If IsInclude = cf.IsInclude AndAlso _categoryID = cf._categoryID Then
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
        Dim recipeIDs As System.Collections.Generic.HashSet(Of Integer) = New System.Collections.Generic.HashSet(Of Integer)
        ' Each category ID yielded here contributes its recipes. UnionWith drops duplicates, so a
        ' recipe filed under two of these categories appears once.
        For Each categoryID As Integer In Category.Descendants(_categoryID)
            recipeIDs.UnionWith(Database.Library.Recipe.CategoryRecipes(categoryID))
        Next
        Return recipeIDs
    End Function
#End Region

End Class
