' Includes or excludes recipes marked "try soon", taking the ID set from Recipe.TrySoonIDs. It is
' shown in its own fixed color instead of the base black.
Imports QuabeLix.Database.Library
Imports System.Windows.Media

Public Class TrySoonFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _displayColor As Color = Color.FromRgb(96, 96, 192)
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return "try soon"
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "NOT try soon"
    End Function

    Public Overrides ReadOnly Property DisplayColor() As Windows.Media.Color
        Get
            Return _displayColor
        End Get
    End Property
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        ' Any two TrySoonFilters with the same include mode are equal, since the filter holds no
        ' other state.
        If TypeOf obj Is TrySoonFilter AndAlso IsInclude = CType(obj, TrySoonFilter).IsInclude Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region " Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        ' Include intersects the current results with this set, and exclude removes its members.
        Return Recipe.TrySoonIDs
    End Function
#End Region

End Class
