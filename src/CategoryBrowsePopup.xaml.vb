' Hosts a row of browse columns in CategoryStackPanel, starting with a MainBrowsePanel at index 0.
' It keeps _categoryBrowsePanels in step with the stack's children, so a panel's PanelID is also
' its index in both. When a column reports a new selection, every column to its right is removed,
' and a new CategoryBrowsePanel is appended if the selected category has children. Non-positive
' IDs from the main column open a TagBrowsePanel instead. Initialize must run first, since it
' creates the panel list.
Imports System.Windows

Partial Public Class CategoryBrowsePopup

#Region "fields"

    Private _categoryBrowsePanels As IList(Of Object)
    Private _currentRecipeIDs As HashSet(Of Integer)

#End Region

#Region "constructors"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#End Region

#Region "methods"

    Public ReadOnly Property CategoryBrowsePanels() As IList(Of Object)
        Get
            Return _categoryBrowsePanels
        End Get
    End Property

    ''' <summary>
    ''' Loads every known recipe ID as the current set, then resets both lists to the single main
    ''' column with PanelID 0.
    ''' </summary>
    Public Sub Initialize(ByVal showTags As Boolean)
        _currentRecipeIDs = New HashSet(Of Integer)
        _currentRecipeIDs.UnionWith(Database.Library.Recipe.RecipeIDs)
        _categoryBrowsePanels = New List(Of Object)
        Me.CategoryStackPanel.Children.Clear()
        Dim mainBrowsePanel As New MainBrowsePanel(0, showTags)
        _categoryBrowsePanels.Add(mainBrowsePanel)
        Me.CategoryStackPanel.Children.Add(mainBrowsePanel)
    End Sub

    ''' <summary>
    ''' Replaces the stored set and marks every item in CategoryBrowsePanel and MainBrowsePanel
    ''' columns active; columns of other types, such as tag panels, are skipped.
    ''' </summary>
    Public Sub SetCurrentRecipeIDs(ByVal currentRecipeIDs As HashSet(Of Integer))
        _currentRecipeIDs = currentRecipeIDs
        For Each browsePanel As Object In _categoryBrowsePanels
            Dim listItems As IEnumerable(Of CategoryListItem) = Nothing
            If TypeOf browsePanel Is CategoryBrowsePanel Then
                listItems = DirectCast(browsePanel, CategoryBrowsePanel).CategoryListItems
            ElseIf TypeOf browsePanel Is MainBrowsePanel Then
                listItems = DirectCast(browsePanel, MainBrowsePanel).CategoryListItems
            End If
            If listItems IsNot Nothing Then
                For Each listItem As CategoryListItem In listItems
                    listItem.IsActive = True
                Next
            End If
        Next
    End Sub

    Private Sub CategoryBrowsePanel_SelectedCategoryChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim raisingControl As CategoryBrowsePanel = DirectCast(e.Source, CategoryBrowsePanel)
        Dim previousCount As Integer = _categoryBrowsePanels.Count
        ' Removes from the end down to PanelID + 1 so indices stay valid while both lists shrink
        ' together; with four columns, a change in column 1 removes indices 3 and then 2.
        For i = _categoryBrowsePanels.Count - 1 To raisingControl.PanelID + 1 Step -1
            Me.CategoryStackPanel.Children.RemoveAt(i)
            _categoryBrowsePanels.RemoveAt(i)
        Next
        If Database.Lexicon.Category.Children(raisingControl.SelectedCategoryID).Count > 0 Then
            Dim newPanel As New CategoryBrowsePanel(raisingControl.PanelID + 1, raisingControl.SelectedCategoryID)
            _categoryBrowsePanels.Add(newPanel)
            Me.CategoryStackPanel.Children.Add(newPanel)
            ' Animates only when the column count changed. With columns 0 to 2 and a change in
            ' column 1, index 2 is removed and a new one is added, so the count stays 3 and the
            ' replacement appears without sliding.
            If _categoryBrowsePanels.Count <> previousCount Then newPanel.SlideOut()
        End If
    End Sub

    Private Sub MainBrowsePanel_SelectedCategoryChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim raisingControl As MainBrowsePanel = DirectCast(e.Source, MainBrowsePanel)
        Dim previousCount As Integer = _categoryBrowsePanels.Count
        For i = _categoryBrowsePanels.Count - 1 To raisingControl.PanelID + 1 Step -1
            Me.CategoryStackPanel.Children.RemoveAt(i)
            _categoryBrowsePanels.RemoveAt(i)
        Next
        ' A positive ID opens a child column only if that category has children; the user category
        ' item (ID -1), or any other non-positive ID, opens a TagBrowsePanel.
        If raisingControl.SelectedCategoryID > 0 Then
            If Database.Lexicon.Category.Children(raisingControl.SelectedCategoryID).Count > 0 Then
                Dim newPanel As New CategoryBrowsePanel(raisingControl.PanelID + 1, raisingControl.SelectedCategoryID)
                _categoryBrowsePanels.Add(newPanel)
                Me.CategoryStackPanel.Children.Add(newPanel)
                If _categoryBrowsePanels.Count <> previousCount Then newPanel.SlideOut()
            End If
        Else
            Dim newPanel As New TagBrowsePanel(raisingControl.PanelID + 1)
            _categoryBrowsePanels.Add(newPanel)
            Me.CategoryStackPanel.Children.Add(newPanel)
            If _categoryBrowsePanels.Count <> previousCount Then newPanel.SlideOut()
        End If
    End Sub

    Private Sub TagBrowsePanel_SelectedTagChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)

    End Sub

#End Region

End Class
