' Matches recipes whose cookbook equals a given name exactly, by looking the name up in
' Recipe.CookbookRecipes rather than running a full-text search as CookbookFilter does.
Imports QuabeLix.Database.Library

Public Class ExactCookbookFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _cookbook As String
#End Region

#Region " Constructors "
    Public Sub New(ByVal cookbook As String)
        _cookbook = cookbook
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        ' An empty name displays as "(none)", so ExactCookbookFilter("") shows "cookbook: (none)",
        ' or "cookbook: NOT (none)" when excluded.
        Return "cookbook: " & If(_cookbook.Length > 0, _cookbook, "(none)")
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "cookbook: NOT " & If(_cookbook.Length > 0, _cookbook, "(none)")
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is ExactCookbookFilter Then
            Dim cf As ExactCookbookFilter = CType(obj, ExactCookbookFilter)
            If IsInclude = cf.IsInclude AndAlso _cookbook = cf._cookbook Then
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
        ' A cookbook with no entry yields an empty set, which an include filter turns into no
        ' results and an exclude filter into no change.
        If Recipe.CookbookRecipes.ContainsKey(_cookbook) Then
            Return Recipe.CookbookRecipes.Item(_cookbook)
        End If
        Return New System.Collections.Generic.HashSet(Of Integer)
    End Function
#End Region

End Class
