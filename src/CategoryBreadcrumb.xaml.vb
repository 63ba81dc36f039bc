' Shows one search term as a removable label. Each constructor fills CategoryNameTextBlock,
' applies the optional font settings and marks the term included or excluded. It also sets
' CategoryID to a category ID, or to a negative code for terms that are not categories. Include
' and Exclude can be called again later to switch the strikethrough on or off. The Remove routed
' event bubbles up from RemoveButton_Click, so a container can handle it once for all its
' breadcrumbs and tell them apart by the event source.
Imports System.Windows

Public Class CategoryBreadcrumb

#Region "Properties"
    ''' <summary>
    ''' Index is only stored here, and unlike the other properties it can be reassigned after
    ''' construction.
    ''' </summary>
    Private _index As Int32
    Public Property Index() As Int32
        Get
            Return _index
        End Get
        Set(ByVal value As Int32)
            _index = value
        End Set
    End Property

    ''' <summary>
    ''' -1 marks a text-field term, and -2, -3 and -4 mark the favorites, try soon and prepared
    ''' terms; the category constructor stores the ID it is given.
    ''' </summary>
    Private _categoryID As Int32
    Public ReadOnly Property CategoryID() As Int32
        Get
            Return _categoryID
        End Get
    End Property

    ''' <summary>
    ''' Only the text-field constructor sets this and SearchText; the other two constructors leave
    ''' both as Nothing.
    ''' </summary>
    Private _textField As String
    Public ReadOnly Property TextField() As String
        Get
            Return _textField
        End Get
    End Property

    Private _searchText As String
    Public ReadOnly Property SearchText() As String
        Get
            Return _searchText
        End Get
    End Property

#End Region

#Region "Constructors"

    'For Categories
    Public Sub New(ByVal index As Int32, ByVal categoryID As Int32, ByVal incl As Boolean, Optional ByVal ff As System.Windows.Media.FontFamily = Nothing, Optional ByVal fs As Double = 12, Optional ByVal fc As System.Windows.Media.Brush = Nothing, Optional ByVal showHeading As Boolean = False)

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _index = index
        _categoryID = categoryID
        ' With showHeading the label reads "category: " followed by the category's name, which is
        ' looked up by ID in the shared category table.
        Me.CategoryNameTextBlock.Text = If(showHeading, "category: ", "") & Database.Lexicon.Category.Categories.Item(categoryID).Name


        ' A missing font family or brush keeps the text block's own styling, while the size is
        ' always applied and is 12 when not given.
        If ff IsNot Nothing Then
            Me.CategoryNameTextBlock.FontFamily = ff
        End If
        Me.CategoryNameTextBlock.FontSize = fs
        If fc IsNot Nothing Then
            Me.CategoryNameTextBlock.Foreground = fc
        End If

        If incl Then
            Me.Include()
        Else
            Me.Exclude()
        End If

    End Sub

    'For Other fields
    Public Sub New(ByVal index As Int32, ByVal textField As String, ByVal searchText As String, ByVal incl As Boolean, Optional ByVal ff As System.Windows.Media.FontFamily = Nothing, Optional ByVal fs As Double = 12, Optional ByVal fc As System.Windows.Media.Brush = Nothing)
        Me.InitializeComponent()
        _index = index
        _categoryID = -1
        _textField = textField
        _searchText = searchText
        ' textField must not be Nothing because ToLower is called on it; "RecipeFullText" with
        ' "pie" shows "text: pie", and "Title" with "pie" shows "title: pie".
        Me.CategoryNameTextBlock.Text = If(textField.ToLower = "recipefulltext", "text", textField.ToLower) & ": " & searchText

        If ff IsNot Nothing Then
            Me.CategoryNameTextBlock.FontFamily = ff
        End If
        Me.CategoryNameTextBlock.FontSize = fs
        If fc IsNot Nothing Then
            Me.CategoryNameTextBlock.Foreground = fc
        End If

        If incl Then
            Me.Include()
        Else
            Me.Exclude()
        End If
    End Sub


    'For Special Fields
    Public Sub New(ByVal index As Int32, ByVal specialText As String, ByVal incl As Boolean, Optional ByVal ff As System.Windows.Media.FontFamily = Nothing, Optional ByVal fs As Double = 12, Optional ByVal fc As System.Windows.Media.Brush = Nothing)
        Me.InitializeComponent()
        ' Matching is case-sensitive; any other value matches no case, which leaves CategoryID at
        ' 0 and the label text as the markup sets it.
        Select Case specialText
            Case "isfavorite"
                _categoryID = -2
                Me.CategoryNameTextBlock.Text = "favorites"
            Case "istrysoon"
                _categoryID = -3
                Me.CategoryNameTextBlock.Text = "try soon"
            Case "isprepared"
                _categoryID = -4
                Me.CategoryNameTextBlock.Text = "prepared"
        End Select

        _index = index


        If ff IsNot Nothing Then
            Me.CategoryNameTextBlock.FontFamily = ff
        End If
        Me.CategoryNameTextBlock.FontSize = fs
        If fc IsNot Nothing Then
            Me.CategoryNameTextBlock.Foreground = fc
        End If

        If incl Then
            Me.Include()
        Else
            Me.Exclude()
        End If
    End Sub

#End Region

#Region "Methods"
    Public Sub Include()
        ' Assigning an empty collection removes any strikethrough that Exclude applied.
        Me.CategoryNameTextBlock.TextDecorations = New System.Windows.TextDecorationCollection()
    End Sub

    Public Sub Exclude()
        Me.CategoryNameTextBlock.TextDecorations = System.Windows.TextDecorations.Strikethrough
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Bubble routing lets an ancestor handle Remove for every breadcrumb it contains.
    ''' </summary>
    Public Shared ReadOnly RemoveEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Remove", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(CategoryBreadcrumb))

    Public Custom Event Remove As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(RemoveEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(RemoveEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub RaiseRemoveEvent()
        Dim args As New RoutedEventArgs(CategoryBreadcrumb.RemoveEvent)
        MyBase.RaiseEvent(args)
    End Sub


#End Region

#Region "Click Handlers"

    ''' <summary>
    ''' Raises Remove with this breadcrumb as the event source, so the handler can tell which
    ''' breadcrumb to drop.
    ''' </summary>
    Public Sub RemoveButton_Click()
        RaiseRemoveEvent()
    End Sub

#End Region


End Class
