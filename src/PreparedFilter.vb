' Includes or excludes recipes marked as prepared, taking the ID set from Recipe.PreparedIDs. It
' is displayed in green rather than the base black.
Imports QuabeLix.Database.Library
Imports System.Windows.Media

Public Class PreparedFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _displayColor As Color = Colors.Green
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "prepared"
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "NOT prepared"
    End Function

    Public Overrides ReadOnly Property DisplayColor() As Windows.Media.Color
        Get
            Return _displayColor
        End Get
    End Property
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        ' Any two PreparedFilters with the same include mode are equal, since the filter holds no
        ' other state.
        If TypeOf obj Is PreparedFilter AndAlso IsInclude = CType(obj, PreparedFilter).IsInclude Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        ' Include intersects the current results with this set, and exclude removes its members.
        Return Recipe.PreparedIDs
    End Function
#End Region

End Class
