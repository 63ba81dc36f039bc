' Shows the root column of the category browser: the children of category 0, plus a user category
' entry with ID -1 when showTags is set. Selecting an entry records its ID, shows its name in
' FilterTextBlock and raises the bubbling SelectedCategoryChanged event. A parent reads the
' event's source to decide which column to open next.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation
Imports QuabeLix.Utilities
Imports QuabeLix.Database

Public Class MainBrowsePanel

#Region "constructors"

    ''' <summary>
    ''' panelID is the column index the parent uses to trim columns. showTags must be stored before
    ''' ShowMain runs, because ShowMain reads it.
    ''' </summary>
    Public Sub New(ByVal panelID As Integer, ByVal showTags As Boolean)
        Me.InitializeComponent()
        _panelID = panelID
        _selectedCategoryID = 0
        _showTags = showTags
        Me.MainListBox.ItemsSource = _categoryListItems
        ShowMain()
    End Sub

#End Region

#Region "methods"

    ''' <summary>
    ''' Rebuilds the bound collection in place from a temporary list. The -1 entry is sorted by Name
    ''' along with the root categories, so it is not necessarily last.
    ''' </summary>
    Public Sub ShowMain()
        Dim categoryListItems As New List(Of CategoryListItem)
        For Each id As Integer In Lexicon.Category.Children(0)
            Dim listItem As New CategoryListItem With {.CategoryID = id, .IsActive = True, .Name = Lexicon.Category.Categories(id).Name}
            categoryListItems.Add(listItem)
        Next
        If _showTags Then categoryListItems.Add(New CategoryListItem With {.CategoryID = -1, .IsActive = True, .Name = "user category"})
        _categoryListItems.BeginEdit()
        _categoryListItems.Clear()
        _categoryListItems.AddRange(categoryListItems)
        _categoryListItems.Sort(Function(c) c.Name, ComponentModel.ListSortDirection.Ascending)
        _categoryListItems.EndEdit()
    End Sub

#End Region

#Region "properties"

    Public ReadOnly Property CategoryListItems() As IEnumerable(Of CategoryListItem)
        Get
            Return _categoryListItems
        End Get
    End Property
    ''' <summary>
    ''' Created once; ShowMain changes only its contents, so the MainListBox binding made in the
    ''' constructor stays valid.
    ''' </summary>
    Private _categoryListItems As New MyObservableCollection(Of CategoryListItem)

    Public Property PanelID() As Integer
        Get
            Return _panelID
        End Get
        Set(ByVal value As Integer)
            _panelID = value
        End Set
    End Property
    Private _panelID As Integer

    Public Property SelectedCategoryID() As Integer
        Get
            Return _selectedCategoryID
        End Get
        Set(ByVal value As Integer)
            _selectedCategoryID = value
        End Set
    End Property
    Private _selectedCategoryID As Integer

    Private _showTags As Boolean

#End Region

#Region "events"

    ' Declare a routed event and register it in the Global Routed Event System
    Public Shared ReadOnly SelectedCategoryChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedCategoryChanged", _
                                         RoutingStrategy.Bubble, _
                                         GetType(RoutedEventHandler), _
                                         GetType(MainBrowsePanel))

    ' Provide CLR accessors for the event
    Public Custom Event SelectedCategoryChanged As RoutedEventHandler

        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedCategoryChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedCategoryChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent

    End Event

    ''' <summary>
    ''' Raised through MyBase so e.Source is this panel, which the popup casts back to
    ''' MainBrowsePanel.
    ''' </summary>
    Private Sub RaiseSelectedCategoryChangedEvent()
        Dim selectedCategoryChangedEventArgs As New RoutedEventArgs(MainBrowsePanel.SelectedCategoryChangedEvent)
        MyBase.RaiseEvent(selectedCategoryChangedEventArgs)
    End Sub

    ''' <summary>
    ''' FindResource throws if no SlideOut resource is found in scope.
    ''' </summary>
    Public Sub SlideOut()
        Dim storyBoard As Storyboard = Me.FindResource("SlideOut")
        storyBoard.Begin()
    End Sub

#End Region

#Region "event handlers"

    ''' <summary>
    ''' A cleared selection resets the ID to 0 and raises nothing. Otherwise the ID is stored first,
    ''' so listeners reading SelectedCategoryID see the new value, which is -1 for the user category
    ''' entry.
    ''' </summary>
    Private Sub MainListBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles MainListBox.SelectionChanged
        If Me.MainListBox.SelectedItem Is Nothing Then
            _selectedCategoryID = 0
        Else
            Dim selectedListItem As CategoryListItem = DirectCast(Me.MainListBox.SelectedItem, CategoryListItem)
            _selectedCategoryID = selectedListItem.CategoryID
            Me.FilterTextBlock.Text = " " & selectedListItem.Name
            RaiseSelectedCategoryChangedEvent()
        End If
    End Sub

#End Region

End Class

''' <summary>
''' A NotSupportedException subtype with only a parameterless constructor, so callers cannot pass a
''' message or inner exception.
''' </summary>
Public Class ImageFormatNotSupportedException
    Inherits NotSupportedException

#Region "constructors"

    Public Sub New()
        'Default constructor
    End Sub

#End Region

End Class
