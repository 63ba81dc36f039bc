' Includes or excludes recipes carrying one user tag, looked up in Recipe.TagRecipes. Unlike
' CategoryFilter, it checks that the tag still exists before using it.
Imports QuabeLix.Database.Library

Public Class TagFilter
    Inherits RecipeFilter

#Region " Private Variables "
    Private _tagID As Integer
#End Region

#Region " Constructors "
    Public Sub New(ByVal tagID As Integer)
        _tagID = tagID
    End Sub
#End Region

#Region " Text "
    Protected Overrides Function GetIncludeDisplayText() As String
        ' For example, if tag 12 is no longer in Tag.Tags, this shows "category: DELETED user
        ' category".
        Return "category: " & If(Tag.Tags.ContainsKey(_tagID), Tag.Tags.Item(_tagID).Name, "DELETED user category")
    End Function

    Protected Overrides Function GetExcludeDisplayText() As String
        Return "category: NOT " & If(Tag.Tags.ContainsKey(_tagID), Tag.Tags.Item(_tagID).Name, "DELETED user category")
    End Function
#End Region

#Region " IsEqual "
    Protected Overrides Function IsEqual(ByVal obj As Object) As Boolean
        If TypeOf obj Is TagFilter Then
            Dim tf As TagFilter = CType(obj, TagFilter)
            ' Equal only for the same tag ID and the same include mode.
            If IsInclude = tf.IsInclude AndAlso _tagID = tf._tagID Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region

#Region "  Filtering "
    Public Overrides Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)
        ' A tag with no recipes, or a deleted tag, yields an empty set.
        If Not Recipe.TagRecipes.ContainsKey(_tagID) Then Return New System.Collections.Generic.HashSet(Of Integer)
        Return Recipe.TagRecipes(_tagID)
    End Function

    ''' <summary>
    ''' False once the tag is gone, which also makes any OrFilter containing this filter invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            Return Tag.Tags.ContainsKey(_tagID)
        End Get
    End Property
#End Region

End Class
