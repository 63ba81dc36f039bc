' Lists every tag sorted by name and reports the user's pick. Selecting a row stores its TagID in
' SelectedTagID, shows the name and the include button, and raises SelectedTagChanged; clicking
' the button raises Include. Both are bubbling routed events, so the host reads SelectedTagID from
' the panel while handling them. Only the constructor that takes a panel ID binds the list box and
' fills it, and ShowTags can be called again to reload the tags.
Imports System.Windows
Imports QuabeLix.Utilities
Imports QuabeLix.Database.Library
Imports System.Windows.Media.Animation

Public Class TagBrowsePanel

#Region "Variables"
    Private _panelID As Int32
    Private _tagID As Int32
    Private _selectedTagID As Int32

    ''' <summary>
    ''' The list box binding and ShowTags share this collection; ShowTags refills it in place
    ''' instead of replacing it, so the binding stays attached.
    ''' </summary>
    Private _tagListItems As New MyObservableCollection(Of TagListItem)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' This constructor leaves the list box unbound and empty and PanelID at 0.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(ByVal panelID As Int32)

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _panelID = panelID

        Me.IncludeButton.ToolTip = "Add"

        ' Here and in the selection handler, 0 stands for no selection.
        Me._selectedTagID = 0

        Me.TagListBox.ItemsSource = _tagListItems
        Me.ShowTags()
    End Sub

#End Region

#Region "Methods"

    Public Sub ShowTags()
        ' The items are built in a separate list first, so the bound collection changes only in
        ' the Clear, AddRange and Sort steps between BeginEdit and EndEdit.
        Dim newTagListItems As New List(Of TagListItem)
        For Each tg As Tag In Database.Library.Tag.Tags.Values
            Dim t As New TagListItem
            With t
                .TagID = tg.TagID
                .IsActive = True
                .Name = tg.Name
            End With
            newTagListItems.Add(t)
        Next
        _tagListItems.BeginEdit()
        _tagListItems.Clear()
        _tagListItems.AddRange(newTagListItems)
        ' The sort is by Name ascending, so "Dessert" comes before "Quick".
        _tagListItems.Sort(Function(t) t.Name, System.ComponentModel.ListSortDirection.Ascending)
        _tagListItems.EndEdit()
    End Sub

#End Region

#Region "Properties"


    Public ReadOnly Property TagListItems() As IEnumerable(Of TagListItem)
        Get
            Return _tagListItems
        End Get
    End Property

    Public Property PanelID() As Int32
        Get
            Return _panelID
        End Get
        Set(ByVal value As Int32)
            _panelID = value
        End Set
    End Property

    ''' <summary>
    ''' TagID is only stored; nothing in this class reads it.
    ''' </summary>
    Public Property TagID() As Int32
        Get
            Return _tagID
        End Get
        Set(ByVal value As Int32)
            _tagID = value
        End Set
    End Property

    Public Property SelectedTagID() As Int32
        Get
            Return _selectedTagID
        End Get
        Set(ByVal value As Int32)
            _selectedTagID = value
        End Set
    End Property

#End Region

#Region "Events"

    Public Shared ReadOnly SelectedTagChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedTagChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(TagBrowsePanel))

    Public Custom Event SelectedTagChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(SelectedTagChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(SelectedTagChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub RaiseSelectedTagChangedEvent()
        Dim args As New RoutedEventArgs(TagBrowsePanel.SelectedTagChangedEvent)
        MyBase.RaiseEvent(args)
    End Sub
    Public Shared ReadOnly IncludeEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Include", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(TagBrowsePanel))

    Public Custom Event [Include] As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(IncludeEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(IncludeEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub RaiseIncludeEvent()
        Dim args As New RoutedEventArgs(TagBrowsePanel.IncludeEvent)
        MyBase.RaiseEvent(args)
    End Sub

#End Region

#Region "Animations"
    Public Sub SlideOut()
        ' FindResource searches this control's resources and then those up the tree for
        ' "SlideOut", and throws if no resource has that key.
        Dim storyBoard As Storyboard = Me.FindResource("SlideOut")
        storyBoard.Begin()
    End Sub


#End Region

#Region "Event Handlers"


    Private Sub IncludeButton_Click()
        RaiseIncludeEvent()
    End Sub


    Private Sub TagListBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Clearing the selection resets SelectedTagID to 0 and hides the button but leaves the
        ' last name in FilterTextBlock; the event is raised in both branches.
        If Me.TagListBox.SelectedItem Is Nothing Then
            _selectedTagID = 0
            Me.IncludeButton.Visibility = Windows.Visibility.Collapsed
        Else
            With CType(Me.TagListBox.SelectedItem, TagListItem)
                _selectedTagID = .TagID
                Me.FilterTextBlock.Text = " " & .Name
                Me.IncludeButton.Visibility = Windows.Visibility.Visible
            End With

        End If
        RaiseSelectedTagChangedEvent()
    End Sub

#End Region

End Class
