' Base for all recipe filters. Each subclass supplies a set of matching recipe IDs, and Apply
' narrows a caller's set in place, intersecting with that set when IsInclude is True and
' subtracting it when False. Display text comes from the subclass's include or exclude text unless
' it is overridden through the text properties. Equality is delegated to each subclass's IsEqual.
Imports System.Windows.Media

Public MustInherit Class RecipeFilter

#Region " Private Variables "
    Protected _isInclude As Boolean = True
    Private _displayText As String = Nothing
    Private _includeDisplayText As String = Nothing
    Private _excludeDisplayText As String = Nothing
    Private _displayColor As Color = Colors.Black
#End Region

#Region " Properties "
    Public Property IsInclude() As Boolean
        Get
            Return _isInclude
        End Get
        Set(ByVal value As Boolean)
            _isInclude = value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors IsInclude over the same field, so setting either property flips both.
    ''' </summary>
    Public Property IsExclude() As Boolean
        Get
            Return Not _isInclude
        End Get
        Set(ByVal value As Boolean)
            _isInclude = Not value
        End Set
    End Property

#Region " Text "
    Public ReadOnly Property DisplayText() As String
        Get
            Return If(_isInclude, IncludeDisplayText, ExcludeDisplayText)
        End Get
    End Property

    ''' <summary>
    ''' Setting a string overrides the subclass text, and setting Nothing restores it.
    ''' </summary>
    Public Property IncludeDisplayText() As String
        Get
            If _includeDisplayText IsNot Nothing Then Return _includeDisplayText
            Return GetIncludeDisplayText()
        End Get
        Set(ByVal value As String)
            _includeDisplayText = value
        End Set
    End Property

    Protected MustOverride Function GetIncludeDisplayText() As String

    Public Property ExcludeDisplayText() As String
        Get
            If _excludeDisplayText IsNot Nothing Then Return _excludeDisplayText
            Return GetExcludeDisplayText()
        End Get
        Set(ByVal value As String)
            _excludeDisplayText = value
        End Set
    End Property

    Protected MustOverride Function GetExcludeDisplayText() As String
#End Region

#End Region

#Region " Constructors "
    Protected Sub New()
        'empty
    End Sub
#End Region

#Region " Equals "
    ''' <summary>
    ''' Routes Equals, and with it List.Remove and Contains, through the subclass comparison.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return IsEqual(obj)
    End Function

    Protected MustOverride Function IsEqual(ByVal obj As Object) As Boolean
#End Region

#Region " Filtering "
    ''' <summary>
    ''' For example, with recipeIDs {1,2,3} and GetRecipeIDs {2,3,4}, include leaves {2,3} and
    ''' exclude leaves {1}. The set passed in is changed, and nothing is returned.
    ''' </summary>
    Public Sub [Apply](ByVal recipeIDs As System.Collections.Generic.HashSet(Of Integer))
        If IsInclude Then
            ApplyInclude(recipeIDs)
        Else
            ApplyExclude(recipeIDs)
        End If
    End Sub

    Public MustOverride Function GetRecipeIDs() As System.Collections.Generic.HashSet(Of Integer)

    Public Overridable ReadOnly Property DisplayColor() As Color
        Get
            Return _displayColor
        End Get
    End Property

    Protected Sub ApplyInclude(ByVal recipeIDs As System.Collections.Generic.HashSet(Of Integer))
        recipeIDs.IntersectWith(Me.GetRecipeIDs)
    End Sub

    Protected Sub ApplyExclude(ByVal recipeIDs As System.Collections.Generic.HashSet(Of Integer))
        recipeIDs.ExceptWith(Me.GetRecipeIDs)
    End Sub

    ''' <summary>
    ''' Subclasses return False when the data they rely on is gone, as TagFilter does for a deleted
    ''' tag.
    ''' </summary>
    Public Overridable ReadOnly Property IsValid() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

End Class
