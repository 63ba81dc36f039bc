' Shows one column of child categories for a parent category ID and reports the user's picks
' through two bubbling routed events. ShowCategory rebuilds a single collection that
' CategoryListBox stays bound to. The selection handler records the chosen ID, toggles
' IncludeButton and raises SelectedCategoryChanged so an ancestor can open the next column.
' PanelID is the column's position and is set by whoever creates the panel. IncludeButton clicks
' raise Include.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation

Imports QuabeLix.Utilities
Imports QuabeLix.Database

Partial Public Class CategoryBrowsePanel

#Region "constructors"

    ''' <summary>
    ''' Leaves CategoryListBox unbound and no category loaded; PanelID and both category IDs stay 0
    ''' until set.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' panelID is the column index the parent uses to trim later columns. The list box is bound to
    ''' _categoryListItems before ShowCategory fills it, so every rebuild of that same collection
    ''' shows in the list.
    ''' </summary>
    Public Sub New(ByVal panelID As Integer, ByVal parentCategoryID As Integer)
        Me.InitializeComponent()
        _panelID = panelID
        Me.IncludeButton.ToolTip = "Add"
        _selectedCategoryID = 0
        Me.CategoryListBox.ItemsSource = _categoryListItems
        ShowCategory(parentCategoryID)
    End Sub

#End Region

#Region "methods"

    ''' <summary>
    ''' Builds the new items in a temporary list, then replaces the bound collection's contents
    ''' between BeginEdit and EndEdit, sorted by Name ascending; for example, children named Soups
    ''' and Bread appear as Bread, Soups. Every item starts with IsActive True. The collection
    ''' instance itself is never replaced, so the ItemsSource binding stays valid.
    ''' </summary>
    Public Sub ShowCategory(ByVal categoryID As Integer)
        _categoryID = categoryID
        Dim categoryListItems As New List(Of CategoryListItem)
        For Each id As Integer In Lexicon.Category.Children(categoryID)
            Dim listItem As New CategoryListItem With {.CategoryID = id, .IsActive = True, .Name = Lexicon.Category.Categories(id).Name}
            categoryListItems.Add(listItem)
        Next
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

    Public Property PanelID() As Integer
        Get
            Return _panelID
        End Get
        Set(ByVal value As Integer)
            _panelID = value
        End Set
    End Property
    Private _panelID As Integer

    Public Property CategoryID() As Integer
        Get
            Return _categoryID
        End Get
        Set(ByVal value As Integer)
            _categoryID = value
        End Set
    End Property
    Private _categoryID As Integer

    Public Property SelectedCategoryID() As Integer
        Get
            Return _selectedCategoryID
        End Get
        Set(ByVal value As Integer)
            _selectedCategoryID = value
        End Set
    End Property
    Private _selectedCategoryID As Integer

    ''' <summary>
    ''' A single instance is shared by the list box binding and CategoryListItems; only its contents
    ''' change.
    ''' </summary>
    Private _categoryListItems As New MyObservableCollection(Of CategoryListItem)

#End Region

#Region "events"

    ' Declare a routed event and register it in the Global Routed Event System
    Public Shared ReadOnly SelectedCategoryChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("SelectedCategoryChanged", _
                                         RoutingStrategy.Bubble, _
                                         GetType(RoutedEventHandler), _
                                         GetType(CategoryBrowsePanel))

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
    ''' Raised through MyBase so e.Source is this panel; the popup casts e.Source back to
    ''' CategoryBrowsePanel to read PanelID and SelectedCategoryID.
    ''' </summary>
    Private Sub RaiseSelectedCategoryChangedEvent()
        Dim selectedCategoryChangedEventArgs As New RoutedEventArgs(CategoryBrowsePanel.SelectedCategoryChangedEvent)
        MyBase.RaiseEvent(selectedCategoryChangedEventArgs)
    End Sub

    ' Declare a routed event and register it in the Global Routed Event System
    Public Shared ReadOnly IncludeEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("Include", _
                                         RoutingStrategy.Bubble, _
                                         GetType(RoutedEventHandler), _
                                         GetType(CategoryBrowsePanel))

    ' Provide CLR accessors for the event
    Public Custom Event Include As RoutedEventHandler

        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(IncludeEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(IncludeEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub RaiseIncludeEvent()
        Dim includeEventArgs As New RoutedEventArgs(CategoryBrowsePanel.IncludeEvent)
        MyBase.RaiseEvent(includeEventArgs)
    End Sub

    ''' <summary>
    ''' FindResource throws if no SlideOut resource is found in scope.
    ''' </summary>
    Public Sub SlideOut()
        Dim storyBoard As Storyboard = Me.FindResource("SlideOut")
        storyBoard.Begin()
    End Sub

    Private Sub IncludeButton_Click() Handles IncludeButton.Click
        RaiseIncludeEvent()
    End Sub

#End Region

#Region "event handlers"

    ''' <summary>
    ''' Clearing the selection sets the ID to 0 and hides IncludeButton without raising an event, so
    ''' the parent's columns to the right are not trimmed. A new selection stores its CategoryID
    ''' before SelectedCategoryChanged is raised, so handlers read the new value.
    ''' </summary>
    Private Sub CategoryListBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles CategoryListBox.SelectionChanged
        If Me.CategoryListBox.SelectedItem Is Nothing Then
            _selectedCategoryID = 0
            Me.IncludeButton.Visibility = Windows.Visibility.Collapsed
        Else
            Dim selectedListItem As CategoryListItem = DirectCast(Me.CategoryListBox.SelectedItem, CategoryListItem)
            _selectedCategoryID = selectedListItem.CategoryID
            Me.FilterTextBlock.Text = " " & selectedListItem.Name
            ' Negative IDs hide IncludeButton without being looked up in Categories; for other
            ' IDs, the category's IsSelectable flag decides whether it can be included.
            If _selectedCategoryID < 0 Then
                Me.IncludeButton.Visibility = Windows.Visibility.Collapsed
            Else
                If Lexicon.Category.Categories(_selectedCategoryID).IsSelectable Then
                    Me.IncludeButton.Visibility = Windows.Visibility.Visible
                Else
                    Me.IncludeButton.Visibility = Windows.Visibility.Collapsed
                End If
            End If
            RaiseSelectedCategoryChangedEvent()
        End If
    End Sub

#End Region

End Class
