' Lets the user attach optional cookbook, website, source and author values and chosen category
' and tag IDs to a list of files, then passes all of it to ImportDialog. The constructor fills the
' file list and cookbook choices. Category and tag picks from a popup go into two ID sets, each
' shown as a breadcrumb whose Index must equal its position in MyBreadcrumbPanel so removal finds
' it. After ImportDialog closes, its result and ID sets are copied here for the caller.
Imports System.Windows
Imports System.Windows.Controls
Imports QuabeLix.Database.Library

Public Class ImportFileDialog
#Region "Private Variables"
    Private _filenames As IEnumerable(Of String)
    ''' <summary>
    ''' Holds no duplicates; the include handlers skip IDs already present, and RemoveCategory
    ''' deletes from one set or the other.
    ''' </summary>
    Private _categoryIDs As HashSet(Of Integer)
    Private _tagIDs As HashSet(Of Integer)
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Set only in ImportButton_Click, so it stays Nothing after Cancel.
    ''' </summary>
    Public ImportedRecipeIDs As HashSet(Of Integer)
    Public ImportedTagIDs As HashSet(Of Integer)
#End Region

#Region "Command Handlers"
    Private Sub ShowHelp()
    End Sub
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Opens the Import Dialog with the necessary information for importing file(s)
    ''' </summary>
    ''' <param name="filenames">Enumerable collection of file name(s) to process</param>
    Public Sub New(filenames As IEnumerable(Of String))
        Me.InitializeComponent()

        _filenames = filenames
        _categoryIDs = New HashSet(Of Integer)
        _tagIDs = New HashSet(Of Integer)

        For Each filename In _filenames
            ' Disabled items show the names but cannot be selected.
            FilenameListBox.Items.Add(New ListBoxItem With {.Content = filename, .IsEnabled = False})
        Next

        CookbookComboBox.Items.Clear()
        Dim cookbooks As List(Of String) = Recipe.CookbookRecipes.Keys.ToList()
        cookbooks.Sort()
        For Each cookbook As String In cookbooks
            ' Skips empty or whitespace-only cookbook keys.
            If cookbook.Trim.Length > 0 Then CookbookComboBox.Items.Add(cookbook)
        Next
    End Sub
#End Region

#Region "Control Events"
    Private Sub ImportButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        'Import the appropriate file(s)...information provided to the ImportDialog include Filenames, CategoryIDs, TagIDs, and metadata...and here we will output the RecipeIDs for updating
        Dim cookbook As String = Nothing
        ' An unchecked box leaves the value Nothing, so only checked fields are passed on.
        If CookbookCheckBox.IsChecked Then cookbook = CookbookComboBox.Text
        Dim website As String = Nothing
        If WebsiteCheckBox.IsChecked Then website = WebsiteTextBox.Text
        Dim source As String = Nothing
        If SourceCheckBox.IsChecked Then source = SourceTextBox.Text
        Dim author As String = Nothing
        If AuthorCheckBox.IsChecked Then author = AuthorTextBox.Text

        Dim importer As New ImportDialog(_filenames, cookbook, website, source, author, _categoryIDs, _tagIDs)
        importer.Owner = Me
        ' This window's result mirrors the importer's, and the ID sets are copied whatever that
        ' result is.
        DialogResult = importer.ShowDialog
        ImportedRecipeIDs = importer.ImportedRecipeIDs
        ImportedTagIDs = importer.ImportedTagIDs
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub
#End Region

#Region "Category Search"
    Private Sub SearchOpenButton_Click() Handles SearchOpenButton.Click
        MyCategoryBrowsePopup.Initialize(True)
        SearchPopup.IsOpen = True
        MyCategoryBrowsePopup.Focus()
    End Sub

    Private Sub SearchPopup_Closed() Handles SearchPopup.Closed
        ' Resets the toggle button however the popup closes.
        SearchOpenButton.IsChecked = False
    End Sub

    Private Sub IncludeCategory(sender As Object, e As RoutedEventArgs)
        SearchPopup.IsOpen = False
        Dim categoryBrowsePanel As CategoryBrowsePanel = DirectCast(e.OriginalSource, CategoryBrowsePanel)
        ' A repeated pick still closes the popup but adds no second breadcrumb.
        If _categoryIDs.Contains(categoryBrowsePanel.SelectedCategoryID) Then
            Exit Sub
        Else
            _categoryIDs.Add(categoryBrowsePanel.SelectedCategoryID)
        End If

        'Add a lovely little breadcrumb to our panel
        Dim breadcrumb As New SearchFilterBreadcrumb(MyBreadcrumbPanel.Children.Count, categoryBrowsePanel.SelectedCategoryID, -1)
        breadcrumb.Margin = New Windows.Thickness(0, 0, 0, 4)

        ' Index was set to Children.Count, which is exactly the slot this Add fills; the -1 tag ID
        ' marks a category crumb.
        Me.MyBreadcrumbPanel.Children.Add(breadcrumb)
    End Sub

    Private Sub IncludeTag(sender As Object, e As RoutedEventArgs)
        SearchPopup.IsOpen = False
        Dim tagBrowsePanel As TagBrowsePanel = DirectCast(e.OriginalSource, TagBrowsePanel)
        If _tagIDs.Contains(tagBrowsePanel.SelectedTagID) Then
            Exit Sub
        Else
            _tagIDs.Add(tagBrowsePanel.SelectedTagID)
        End If

        'Add a lovely little breadcrumb to our panel
        Dim breadcrumb As New SearchFilterBreadcrumb(MyBreadcrumbPanel.Children.Count, -1, tagBrowsePanel.SelectedTagID)
        breadcrumb.Margin = New Windows.Thickness(0, 0, 0, 4)

        Me.MyBreadcrumbPanel.Children.Add(breadcrumb)
    End Sub

    Private Sub RemoveCategory(sender As Object, e As RoutedEventArgs)
        Dim breadcrumb As SearchFilterBreadcrumb = DirectCast(e.OriginalSource, SearchFilterBreadcrumb)

        'Fix indexes
        For i As Integer = breadcrumb.Index + 1 To MyBreadcrumbPanel.Children.Count - 1
            ' Keeps Index equal to position: removing crumb 1 of four shifts crumbs 2 and 3 down
            ' to 1 and 2.
            DirectCast(MyBreadcrumbPanel.Children(i), SearchFilterBreadcrumb).Index -= 1
        Next

        MyBreadcrumbPanel.Children.RemoveAt(breadcrumb.Index)
        ' Tag crumbs carry -1 as CategoryID, so they fall to the tag branch.
        If breadcrumb.CategoryID > 0 Then
            _categoryIDs.Remove(breadcrumb.CategoryID)
        Else
            _tagIDs.Remove(breadcrumb.TagID)
        End If
    End Sub
#End Region
End Class
