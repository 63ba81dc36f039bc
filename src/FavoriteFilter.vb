' Includes or excludes recipes marked as favorites, taking the ID set from Recipe.FavoriteIDs. It
' is shown in its own fixed color instead of the base black.
Imports QuabeLix.Database.Library
Imports System.Windows.Media

Public Class FavoriteFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _displayColor As Color = Color.FromRgb(240, 64, 64)
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "favorite"
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "NOT favorite"
    End Function

    Public Overrides ReadOnly Property DisplayColor() As Color
        Get
            Return _displayColor
        End Get
    End Property
#End Region

#Region " IsEqual "
    ''' <summary>
    ''' Any two FavoriteFilters with the same include mode are equal, since the filter holds no
    ''' other state.
    ''' </summary>
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is FavoriteFilter AndAlso IsInclude = CType(obj, FavoriteFilter).IsInclude Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        ' Include intersects the current results with this set, and exclude removes its members.
        Return Recipe.FavoriteIDs
    End Function
#End Region

End Class
