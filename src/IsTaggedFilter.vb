' Includes or excludes recipes that carry at least one tag, found by scanning Recipe.RecipeTags.
' Its display text calls tags "user categories", matching the wording of TagFilter.
Imports QuabeLix.Database.Library

Public Class IsTaggedFilter
    Inherits RecipeFilter

#Region " Constructors "
    Public Sub New()
        'empty
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "is categorized by user category"
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "is not categorized by user category"
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        ' Equal to any IsTaggedFilter with the same include mode.
        If TypeOf obj Is IsTaggedFilter AndAlso IsInclude = CType(obj, IsTaggedFilter).IsInclude Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        Dim recipeIDs As New System.Collections.Generic.HashSet(Of Integer)
        For Each kvp As KeyValuePair(Of Integer, System.Collections.Generic.HashSet(Of Integer)) In Recipe.RecipeTags
            ' Entries with an empty set are skipped, so {5: {}, 6: {9}} gives {6}, and recipes
            ' absent from RecipeTags are never included.
            If kvp.Value.Count > 0 Then recipeIDs.Add(kvp.Key)
        Next
        Return recipeIDs
    End Function
#End Region

End Class
