' Includes or excludes recipes filed under at least one category, found by scanning
' Recipe.RecipeCategories, which maps recipe IDs to sets of integers.
Imports QuabeLix.Database.Library

Public Class IsCategorizedFilter
    Inherits RecipeFilter

#Region " Constructors "
    Public Sub New()
        'empty
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "is categorized"
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "is not categorized"
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        ' Equal to any IsCategorizedFilter with the same include mode.
        If TypeOf obj Is IsCategorizedFilter AndAlso IsInclude = CType(obj, IsCategorizedFilter).IsInclude Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        Dim recipeIDs As New System.Collections.Generic.HashSet(Of Integer)
        For Each kvp As KeyValuePair(Of Integer, System.Collections.Generic.HashSet(Of Integer)) In Recipe.RecipeCategories
            ' An entry holding an empty set counts as uncategorized, so for example {5: {}, 6:
            ' {2}} gives {6}.
            If kvp.Value.Count > 0 Then recipeIDs.Add(kvp.Key)
        Next
        Return recipeIDs
    End Function
#End Region

End Class
