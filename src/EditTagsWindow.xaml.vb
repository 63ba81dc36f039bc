' Lets the user stage edits to the library's tags (shown as user categories): adding, renaming,
' merging, converting to a category and deleting, all held in memory until applied. _tags is bound
' to the list box and holds one item per visible tag, with TagID 0 marking a tag not yet saved.
' _tagsToDelete and _categoryTags collect IDs of existing tags to remove or to convert.
' ApplyChanges wraps the staged state in edit commands run in one database transaction and
' registered for undo. Every staging action enables ApplyButton, which ApplyChanges also treats as
' its dirty flag.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class EditTagsWindow
  Inherits System.Windows.Window

  ''' <summary>
  ''' Kept sorted by name after every add, rename and reload; each item's MergeTagIDs lists saved
  ''' tag IDs already folded into it by merges.
  ''' </summary>
  Private _tags As MyObservableCollection(Of EditTagItem)
  ''' <summary>
  ''' Saved tag IDs to remove on apply; a set, so staging the same ID twice through merge, convert
  ''' or delete is harmless.
  ''' </summary>
  Private _tagsToDelete As HashSet(Of Integer)
  ''' <summary>
  ''' Category ID mapped to the saved tag IDs converted into it.
  ''' </summary>
  Private _categoryTags As Dictionary(Of Integer, HashSet(Of Integer))

  Public Sub New()
    InitializeComponent()
    ' Also called after Apply, so it must fully reset the staged state as well as reload the list.
    Initialize()
  End Sub

  Private Sub Initialize()
    _tags = New MyObservableCollection(Of EditTagItem)
    ' Counts skip recipes in DeletedIDs, so a tag on recipes {1,2,3} with 3 deleted shows 2.
    For Each tag As Database.Library.Tag In Database.Library.Tag.Tags.Values
      _tags.Add(New EditTagItem( _
        tag.TagID, _
        tag.Name, _
        (Database.Library.Recipe.TagRecipes(tag.TagID).Except(Database.Library.Recipe.DeletedIDs).Count)))
    Next
    _tagsToDelete = New HashSet(Of Integer)
    _categoryTags = New Dictionary(Of Integer, HashSet(Of Integer))

    TagListBox.ItemsSource = _tags
    ' Sorting happens after binding, and the sorted collection is what the list box shows.
    _tags.Sort(Function(t) t.Name, ListSortDirection.Ascending)
  End Sub

  Private Sub EditTagsWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    TagToAddTextBox.Focus()
  End Sub

  Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' Cancel discards staged edits simply by closing, since they live only in this window's
    ' fields.
    ApplyChanges()
    Close()
  End Sub

  Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Close()
  End Sub

  Private Sub ApplyButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ApplyChanges()
    ' Reload so the list reflects the library after the commands ran and the staging sets start
    ' empty.
    Initialize()
  End Sub

  Private Sub TagToAddTextBox_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
    UpdateAddTagButtonIsEnabled()
  End Sub

  Private Sub UpdateAddTagButtonIsEnabled()
    ' Duplicate check is on trimmed, lowercased text, so "  Soup " is refused when "soup" exists.
    Dim s As String = TagToAddTextBox.Text.Trim
    AddTagButton.IsEnabled = (s.Length > 0)
    For Each tag As EditTagItem In _tags
      If tag.Name.ToLower = s.ToLower Then
        AddTagButton.IsEnabled = False
        Exit Sub
      End If
    Next
  End Sub

  Private Sub TagToAddTextBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
    If e.Key = Key.Enter Then
      ' Enter is not guarded by the button's enabled state, so blank text is checked here;
      ' TryAddTag still rejects duplicates.
      If TagToAddTextBox.Text.Trim.Length > 0 Then
        If TryAddTag(TagToAddTextBox.Text.Trim) Then
          TagToAddTextBox.Text = ""
          TagToAddTextBox.Focus()
          ApplyButton.IsEnabled = True
        End If
      End If
    End If
  End Sub

  Private Sub AddTagButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    If TryAddTag(TagToAddTextBox.Text.Trim) Then
      TagToAddTextBox.Text = ""
      TagToAddTextBox.Focus()
      ApplyButton.IsEnabled = True
    End If
  End Sub

  Private Sub TagListBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
    ' Rename needs exactly one tag and merge needs at least two; convert and delete accept any
    ' non-empty selection.
    If TagListBox.SelectedItems.Count = 0 Then
      RenameTagButton.IsEnabled = False
      MergeTagsButton.IsEnabled = False
      ConvertTagsButton.IsEnabled = False
      DeleteTagsButton.IsEnabled = False
    ElseIf TagListBox.SelectedItems.Count = 1 Then
      RenameTagButton.IsEnabled = True
      MergeTagsButton.IsEnabled = False
      ConvertTagsButton.IsEnabled = True
      DeleteTagsButton.IsEnabled = True
    Else
      RenameTagButton.IsEnabled = False
      MergeTagsButton.IsEnabled = True
      ConvertTagsButton.IsEnabled = True
      DeleteTagsButton.IsEnabled = True
    End If
  End Sub

  Private Function TryAddTag(ByVal name As String) As Boolean
    For Each tag As EditTagItem In _tags
      ' A case-insensitive duplicate returns False, leaving the typed text in the box.
      If tag.Name.ToLower = name.ToLower Then Return False
    Next

    ' TagID 0 and count 0 mark a pending new tag.
    _tags.Add(New EditTagItem(0, name, 0))
    _tags.Sort(Function(t) t.Name, ListSortDirection.Ascending)
    Return True
  End Function

  Private Sub RenameTagButton_Click()
    Dim tag As EditTagItem = TagListBox.SelectedItem
    ' Names other than the renamed tag, lowercased, are passed to the dialog as names already
    ' taken.
    Dim existingNames As New List(Of String)
    For Each otherTag As EditTagItem In _tags
      If Not (tag.Equals(otherTag)) Then existingNames.Add(otherTag.Name.ToLower)
    Next

    Dim renameTagDialog As New RenameTagDialog(tag.Name, existingNames)
    renameTagDialog.Owner = Me
    If renameTagDialog.ShowDialog() Then
      tag.Name = renameTagDialog.NewName
      _tags.Sort(Function(t) t.Name, ListSortDirection.Ascending)
      ' Sorting may move the item, so it is reselected and scrolled back into view.
      TagListBox.SelectedItem = tag
      TagListBox.ScrollIntoView(tag)
      ApplyButton.IsEnabled = True
    End If
  End Sub

  Private Sub MergeTagsButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' The set drops duplicate names and orders the choices shown in the dialog.
    Dim uniqueNames As New SortedSet(Of String)
    For Each tag As EditTagItem In TagListBox.SelectedItems
      uniqueNames.Add(tag.Name)
    Next

    Dim mergeTagsDialog As New MergeTagsDialog(uniqueNames)
    mergeTagsDialog.Owner = Me
    If mergeTagsDialog.ShowDialog() Then
      ' Identify the largest tag in the selected tags.
      Dim largestTag As EditTagItem = Nothing
      ' The survivor is the first selected tag, replaced by any saved tag with more recipes; an
      ' unsaved one is replaced by the next tag outright. Selecting new X, A (5 recipes), B (8)
      ' gives X, then A, then B.
      For Each tag As EditTagItem In TagListBox.SelectedItems
        If largestTag Is Nothing OrElse largestTag.TagID = 0 Then largestTag = tag
        If tag.TagID > 0 AndAlso _
          Database.Library.Recipe.TagRecipes(largestTag.TagID).Count _
          < Database.Library.Recipe.TagRecipes(tag.TagID).Count Then
          largestTag = tag
        End If
      Next

      ' Rename the largest tag with the new name and add other selected tags to its merge queue.
      largestTag.Name = mergeTagsDialog.MergeName
      ' Removal waits until the loop ends because removing from _tags while iterating
      ' SelectedItems would change the selection being walked.
      Dim tagsToRemove As New List(Of EditTagItem)
      For Each tag As EditTagItem In TagListBox.SelectedItems
        If Not (largestTag.Equals(tag)) Then
          tagsToRemove.Add(tag)
          If tag.TagID > 0 Then
            ' The absorbed tag's own ID and its earlier merges both move to the survivor, so
            ' chained merges collapse into one item.
            largestTag.MergeTagIDs.Add(tag.TagID)
            _tagsToDelete.Add(tag.TagID)
          End If
          For Each tagID As Integer In tag.MergeTagIDs
            largestTag.MergeTagIDs.Add(tagID)
            _tagsToDelete.Add(tagID)
          Next
        End If
      Next

      ' Remove tags whose recipes have been merged to the largest tag.
      For Each t As EditTagItem In tagsToRemove
        _tags.Remove(t)
      Next

      ' Update the count for the largest tag to reflect recipes with any merged tags.
      Dim recipeIDs As New HashSet(Of Integer)
      ' A set union counts a recipe carrying several merged tags once: A on {1,2} and B on {2,3}
      ' give 3.
      If largestTag.TagID > 0 Then
        recipeIDs.UnionWith(Database.Library.Recipe.TagRecipes(largestTag.TagID).Except(Database.Library.Recipe.DeletedIDs))
      End If
      For Each tagID As Integer In largestTag.MergeTagIDs
        recipeIDs.UnionWith(Database.Library.Recipe.TagRecipes(tagID).Except(Database.Library.Recipe.DeletedIDs))
      Next
      largestTag.Count = recipeIDs.Count

      ' Names of removed tags may now be free to add again.
      UpdateAddTagButtonIsEnabled()
      ApplyButton.IsEnabled = True
    End If
  End Sub

  Private Sub ConvertTagsButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim convertTagsDialog As New ConvertTagsDialog
    convertTagsDialog.Owner = Me
    If convertTagsDialog.ShowDialog Then
      Dim categoryID As Integer = convertTagsDialog.CategoryID
      ' Repeated conversions into one category accumulate in the same set.
      If Not _categoryTags.ContainsKey(categoryID) Then
        _categoryTags.Add(categoryID, New HashSet(Of Integer))
      End If

      Dim convertedTags As New List(Of EditTagItem)
      For Each tag As EditTagItem In TagListBox.SelectedItems
        convertedTags.Add(tag)
        If tag.TagID > 0 Then
          ' With KeepTags the tags stay listed and undeleted; only the category mapping is
          ' recorded.
          If Not convertTagsDialog.KeepTags Then _tagsToDelete.Add(tag.TagID)
          _categoryTags(categoryID).Add(tag.TagID)
        End If
        For Each tagID As Integer In tag.MergeTagIDs
          If Not convertTagsDialog.KeepTags Then _tagsToDelete.Add(tagID)
          _categoryTags(categoryID).Add(tagID)
        Next
      Next

      If Not convertTagsDialog.KeepTags Then
        For Each t As EditTagItem In convertedTags
          _tags.Remove(t)
        Next
        UpdateAddTagButtonIsEnabled()
      End If

      ApplyButton.IsEnabled = True
    End If
  End Sub

  Private Sub DeleteTagsButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim removedTags As New List(Of EditTagItem)
    For Each tag As EditTagItem In TagListBox.SelectedItems
      removedTags.Add(tag)
      ' Unsaved tags (ID 0) need no deletion and just leave the list; their merged IDs still must
      ' be deleted.
      If tag.TagID > 0 Then _tagsToDelete.Add(tag.TagID)
      For Each tagID As Integer In tag.MergeTagIDs
        _tagsToDelete.Add(tagID)
      Next
    Next
    For Each tag As EditTagItem In removedTags
      _tags.Remove(tag)
    Next

    UpdateAddTagButtonIsEnabled()
    ApplyButton.IsEnabled = True
  End Sub

  Private Sub ApplyChanges()
    Try
      ' When nothing is staged this is a no-op, so OK without changes writes nothing.
      If ApplyButton.IsEnabled Then
        Dim renameTagsEditCommand As New RenameTagsEditCommand(_tags)
        Dim addTagsEditCommand As New AddTagsEditCommand(_tags)
        Dim convertTagsEditCommand As New ConvertTagsEditCommand(_categoryTags)
        Dim mergeAndDeleteTagsEditCommand As New MergeAndDeleteTagsEditCommand(_tags, _tagsToDelete)
        ' The four commands run in this order inside one multi-command, which is undone as a unit.
        Dim editCommands As New MultiEditCommand(New IEditCommand() {renameTagsEditCommand, addTagsEditCommand, convertTagsEditCommand, mergeAndDeleteTagsEditCommand}, "Edit User Categories")
        Dim transactionCommand As New TransactionalEditCommand(Common.LibraryDatabase, editCommands)
        ' The refresh wrapper is outermost and is the object stored for undo.
        Dim refreshCommand As New RefreshRecipeSelectorAndSelectedRecipeEditCommand(transactionCommand)
        refreshCommand.Execute()
        My.Application.GlobalUndoProvider.AddEditCommand(refreshCommand)
        ApplyButton.IsEnabled = False
      End If
    Catch ex As Exception
      ' On failure the cached tags and recipes are reloaded to drop partial in-memory changes.
      ' ApplyButton stays enabled, so the staged edits remain and can be retried.
      Database.Library.Tag.Initialize()
      Database.Library.Recipe.Initialize()
      MessageBox.Show("Failed to save changes.")
    End Try
  End Sub

End Class
