' Code-behind for a breadcrumb that shows either one search filter or a category or tag name, with
' a remove button whose click raises the bubbling Remove routed event for a parent to handle. The
' filter constructor and Refresh take the text and tooltip from the filter's DisplayText, while
' the ID constructor picks a category or tag name. The remove button's grid column is sized from
' its panel's actual width.
Imports System.Windows
Imports System.Windows.Media

Public Class SearchFilterBreadcrumb

#Region " Public Variables "
    Public Index As Integer
    Public Filter As RecipeFilter
    Public CategoryID As Integer
    Public TagID As Integer
#End Region

#Region " Constructors "
    Public Sub New(ByVal index As Integer, ByVal filter As RecipeFilter)
        InitializeComponent()
        Me.Index = index
        Me.Filter = filter

        ' Add any initialization after the InitializeComponent() call.
        If Me.Filter IsNot Nothing Then
            Me.MyTextBlock.Text = Me.Filter.DisplayText
            Me.MyTextBlock.ToolTip = Me.Filter.DisplayText
            Me.MyTextBlock.Foreground = New SolidColorBrush(Me.Filter.DisplayColor)
        End If
        ' Before layout, ActualWidth is usually 0, so RemoveButtonStackPanel_SizeChanged applies
        ' the same rule again once the panel has a size.
        Me.RemoveButtonStackPanelColumn.Width = New GridLength(Me.RemoveButtonStackPanel.ActualWidth)
    End Sub

    Public Sub New(ByVal index As Integer, ByVal categoryID As Integer, ByVal tagID As Integer)
        Me.InitializeComponent()
        Me.Index = index
        Me.CategoryID = categoryID
        Me.TagID = tagID

        ' Add any initialization after the InitializeComponent() call.
        If categoryID > 0 Then
            Me.MyTextBlock.Text = Database.Lexicon.Category.Categories.Item(categoryID).Name
            Me.MyTextBlock.ToolTip = Database.Lexicon.Category.Categories.Item(categoryID).Name
        Else
            Me.MyTextBlock.Text = Database.Library.Tag.Tags.Item(tagID).Name
            Me.MyTextBlock.ToolTip = Database.Library.Tag.Tags.Item(tagID).Name
        End If
        If Me.Filter IsNot Nothing Then
            Me.MyTextBlock.Foreground = New SolidColorBrush(Me.Filter.DisplayColor)
        End If

        Me.RemoveButtonStackPanelColumn.Width = New GridLength(Me.RemoveButtonStackPanel.ActualWidth)
        Me.RemoveButton.ToolTip = "Remove this category from recipe."

    End Sub
#End Region

#Region " UI "

    ''' <summary>
    ''' Needs Filter to be set, so it suits breadcrumbs made with the filter constructor. Call it
    ''' after changing the filter, for example after toggling IsInclude, to show the new text.
    ''' </summary>
    Public Sub Refresh()
        Me.MyTextBlock.Text = Me.Filter.DisplayText
        Me.MyTextBlock.ToolTip = Me.Filter.DisplayText
    End Sub

    Private Sub RemoveButtonStackPanel_SizeChanged()
        Me.RemoveButtonStackPanelColumn.Width = New GridLength(Me.RemoveButtonStackPanel.ActualWidth)
    End Sub
#End Region

#Region " Events "
    Public Shared ReadOnly RemoveEvent As RoutedEvent = EventManager.RegisterRoutedEvent( _
        "Remove", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(SearchFilterBreadcrumb))

    Public Custom Event Remove As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(RemoveEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(RemoveEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            ' The sender argument is not used; UIElement.RaiseEvent routes e upward from this
            ' breadcrumb.
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub RaiseRemoveEvent()
        Me.RaiseEvent(New RoutedEventArgs(SearchFilterBreadcrumb.RemoveEvent))
    End Sub

    Public Sub RemoveButton_Click()
        RaiseRemoveEvent()
    End Sub
#End Region

End Class
