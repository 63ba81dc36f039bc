''' <summary>
''' Carries one row of a filter list: the constructor takes every value at once and the properties
''' only read them back, so changing a row means creating a new instance. Type says which kind of
''' row it is, Data holds an untyped payload and Filter holds the RecipeFilter reference passed in.
''' No change notification is raised.
''' </summary>
Public Class FilterListItem
#Region "Fields"
    Private _type As FilterListItemType
    Private _displayText As String
    Private _hasChildren As Boolean
    Private _isActive As Boolean
    Private _showExclude As Boolean
    Private _data As Object

    Private _filter As RecipeFilter

#End Region

#Region "Constructors"

    'Creates a list item with text and whether it has children
    Public Sub New(ByVal type As FilterListItemType, ByVal displayText As String, ByVal hasChildren As Boolean, ByVal isActive As Boolean, ByVal showExclude As Boolean, ByVal data As Object, ByVal filter As RecipeFilter)
        ' Values are stored exactly as given, with no checks, so data and filter may be Nothing.
        _type = type
        _displayText = displayText
        _hasChildren = hasChildren
        _isActive = isActive
        _showExclude = showExclude
        _data = data
        _filter = filter
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Type() As FilterListItemType
        Get
            Return _type
        End Get
    End Property

    Public ReadOnly Property DisplayText() As String
        Get
            Return _displayText
        End Get
    End Property

    Public ReadOnly Property HasChildren() As Boolean
        Get
            Return _hasChildren
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
    End Property

    Public ReadOnly Property ShowExclude() As Boolean
        Get
            Return _showExclude
        End Get
    End Property

    ''' <summary>
    ''' Callers must cast Data themselves, because nothing here ties its runtime type to Type.
    ''' </summary>
    Public ReadOnly Property Data() As Object
        Get
            Return _data
        End Get
    End Property

    Public ReadOnly Property Filter() As RecipeFilter
        Get
            Return _filter
        End Get
    End Property

    ''' <summary>
    ''' The kinds form one flat enum, and header, sub-header and item kinds differ only by member
    ''' name.
    ''' </summary>
    Public Enum FilterListItemType
        Category
        CookbookHeader
        Cookbook
        TagHeader
        Tag
        RecipeDetailsHeader
        ServingsHeader
        TimeHeader
        ServingsSubHeader
        TimeSubHeader
        Servings
        Time
        HasPhoto
        TrySoon
        Prepared
        Favorite
        IsCategorized
        IsCategorizedBy
    End Enum

#End Region


End Class
