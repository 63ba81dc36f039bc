' Includes or excludes recipes that have photos, treating every recipe ID that appears as a key in
' Recipe.RecipePhotoCount as having one.
Imports QuabeLix.Database.Library

Public Class HasPhotoFilter
    Inherits RecipeFilter

#Region " Constructors "
    Public Sub New()
        'empty
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "photo"
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "no photo"
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        ' Equal to any HasPhotoFilter with the same include mode.
        If TypeOf obj Is HasPhotoFilter AndAlso IsInclude = CType(obj, HasPhotoFilter).IsInclude Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        Dim recipeIDs As New System.Collections.Generic.HashSet(Of Integer)
        ' Only presence as a key matters here; the count value stored against each key is not
        ' read.
        For Each recipeID As Integer In Recipe.RecipePhotoCount.Keys
            recipeIDs.Add(recipeID)
        Next
        Return recipeIDs
    End Function
#End Region

End Class
