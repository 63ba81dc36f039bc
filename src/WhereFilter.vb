' Filters recipes by a column comparison, handing the column, the relation and an optional integer
' value to Recipe.FindRecipeIDsWhere. The caller supplies the display text, and exclusion prefixes
' it with "NOT ".
Imports QuabeLix.Database.Library

Public Class WhereFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _column As String
    Private _relation As String
    Private _value As Nullable(Of Integer)
    Private _displayText As String
#End Region

#Region " Constructors "
    Public Sub New(ByVal column As String, ByVal relation As String, ByVal value As Nullable(Of Integer), _
                   ByVal displayText As String)
        _column = column
        _relation = relation
        _value = value
        _displayText = displayText
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        Return _displayText
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "NOT " & _displayText
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is WhereFilter Then
            Dim wf As WhereFilter = CType(obj, WhereFilter)
            ' Column and relation compare case-insensitively, and the display text is ignored.
            ' Values match when both are missing or both hold the same number, so ("A", ">=", 3,
            ' "x") equals ("a", ">=", 3, "y") but not ("a", ">=", Nothing, "y").
            If IsInclude = wf.IsInclude AndAlso _column.ToLower = wf._column.ToLower AndAlso _
                _relation.ToLower = wf._relation.ToLower AndAlso _
                ((_value.HasValue = False And wf._value.HasValue = False) OrElse _
                (_value.HasValue AndAlso wf._value.HasValue AndAlso _value.Value = wf._value.Value)) Then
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
        Return Recipe.FindRecipeIDsWhere(_column, _relation, _value)
    End Function
#End Region

End Class
