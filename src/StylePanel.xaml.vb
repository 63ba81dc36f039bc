' Lets the user pick, create, rename, edit, reset and delete display styles, previewing every edit
' in a recipe display panel. The display ticket holds a working copy of the selected style. Each
' edit handler parses its control, writes into that copy, sets the unsaved flag, enables Reset and
' refreshes the preview. Edits reach the stored style in Style.Styles only through SaveChanges,
' which runs before another style is selected, before a new style is created, and from
' SaveBeforeClosing. Initialize must run before any handler, because they all read the ticket and
' panel it stores. The style list is rebuilt in several places with _forgoUpdate raised, so the
' selection handler neither saves nor reloads during the rebuild.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports QuabeLix.Database.Settings

Partial Public Class StylePanel

#Region " Fields "
	''' <summary>
	''' Set by each edit handler and cleared on save, discard, delete or a new selection;
	''' UnsavedChanges also treats a changed name box as unsaved.
	''' </summary>
	Private _unsavedChanges As Boolean
	''' <summary>
	''' Key into Style.Styles of the style being edited. SaveChanges writes to this entry, so it
	''' must change only after pending edits are saved.
	''' </summary>
	Private _selectedStyleID As Integer
	Private _recipeDisplayPanel As RecipeDisplayPanel
	''' <summary>
	''' Its Style is a copy of the selected style, so edits change the preview without touching the
	''' stored style.
	''' </summary>
	Private _displayTicket As DisplayTicket
	''' <summary>
	''' Raised while the style list is cleared and refilled, so StyleListBox_SelectionChanged
	''' returns at once instead of saving and reloading the fields.
	''' </summary>
	Private _forgoUpdate As Boolean = False
	''' <summary>
	''' Owner window for the delete confirmation dialog.
	''' </summary>
	Private _owner As Window
#End Region

#Region " Methods "
	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' Must be called once after construction, with a ticket whose Style is not Nothing, because
	''' the name box is filled from it straight away.
	''' </summary>
	Public Sub Initialize(ByVal rdp As RecipeDisplayPanel, ByVal dt As DisplayTicket, ByVal owner As Window)
		_unsavedChanges = False
		' The last selected style is restored from the user setting; if no listed style has this
		' ID, the first item is selected instead.
		_selectedStyleID = UserSetting.UserSettings("SelectedStyleID").IntegerValue
		_displayTicket = dt
		_recipeDisplayPanel = rdp
		_owner = owner
		StyleNameTextBox.Text = dt.Style.Name

		Dim newComboBoxItem As ComboBoxItem

		' Populate font combo boxes:
		Dim fontComboBoxList As New List(Of ComboBox)
		fontComboBoxList.Add(NameFontFamilyComboBox)
		fontComboBoxList.Add(HeadingFontFamilyComboBox)
		fontComboBoxList.Add(TextFontFamilyComboBox)
		' Each family box gets one item per installed system font, shown in that font at size 20;
		' sorting by Content after filling lists the fonts alphabetically.
		For Each fontComboBox As ComboBox In fontComboBoxList
			For Each font As FontFamily In Fonts.SystemFontFamilies
				newComboBoxItem = New ComboBoxItem()
				newComboBoxItem.Content = font.ToString()
				newComboBoxItem.Tag = font
				newComboBoxItem.FontFamily = font
				newComboBoxItem.FontSize = 20
				newComboBoxItem.Margin = New Thickness(2)
				fontComboBox.Items.Add(newComboBoxItem)
			Next
			fontComboBox.Items.SortDescriptions.Clear()
			fontComboBox.Items.SortDescriptions.Add(New SortDescription("Content", ListSortDirection.Ascending))
		Next

		' Populate font size combo boxes:
		Dim fontSizeComboBoxList As New List(Of ComboBox)
		fontSizeComboBoxList.Add(NameFontSizeComboBox)
		fontSizeComboBoxList.Add(HeadingFontSizeComboBox)
		fontSizeComboBoxList.Add(TextFontSizeComboBox)
		' Preset sizes only; a typed size is still accepted if it parses and is above zero, capped
		' at 100 by the size handlers.
		Dim fontSizeList() As Double = {6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 18, 20, 22, 24, 26, 28, 32, 36, 40, 44, 48, 54, 60, 72}
		For Each fontSizeComboBox As ComboBox In fontSizeComboBoxList
			For Each sizeValue As Double In fontSizeList
				newComboBoxItem = New ComboBoxItem()
				newComboBoxItem.Content = sizeValue.ToString()
				newComboBoxItem.Tag = sizeValue
				fontSizeComboBox.Items.Add(newComboBoxItem)
			Next
		Next

		' Populate style list box with System & User styles in the order they appear in their respective dictionaries:
		Dim selectedListBoxItem As ListBoxItem = Nothing
		Dim styleListBoxItem As ListBoxItem
		' Each item carries the stored Style object in Tag so handlers can get back to it; Content
		' holds the name that the sort uses.
		For Each currentStyle As QuabeLix.Database.Settings.Style In QuabeLix.Database.Settings.Style.Styles.Values
			styleListBoxItem = New ListBoxItem()
			styleListBoxItem.Content = currentStyle.Name
			styleListBoxItem.Tag = currentStyle
			StyleListBox.Items.Add(styleListBoxItem)
			If currentStyle.StyleID = _selectedStyleID Then selectedListBoxItem = styleListBoxItem
		Next

		If selectedListBoxItem IsNot Nothing Then
			' Selecting an item lets the selection handler load the style's values into the
			' fields, copy it into the ticket and refresh the preview.
			StyleListBox.SelectedItem = selectedListBoxItem
		Else
			StyleListBox.SelectedIndex = 0
		End If

		' Apply alphabetical sort to the style list box:
		StyleListBox.Items.SortDescriptions.Clear()
		' The sort reorders only the view, so the item selected above stays selected.
		StyleListBox.Items.SortDescriptions.Add(New SortDescription("Content", ListSortDirection.Ascending))
		StyleListBox.Focus()
	End Sub

	Private Sub StylePanel_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		' Watching ComboBox.Text, rather than the selection, means both picking a font and typing
		' a family name reach the ValueChanged handlers.
		Dim changeNotifier As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(ComboBox.TextProperty, GetType(ComboBox))
		changeNotifier.AddValueChanged(NameFontFamilyComboBox, AddressOf NameFontFamilyComboBox_ValueChanged)
		changeNotifier.AddValueChanged(HeadingFontFamilyComboBox, AddressOf HeadingFontFamilyComboBox_ValueChanged)
		changeNotifier.AddValueChanged(TextFontFamilyComboBox, AddressOf TextFontFamilyComboBox_ValueChanged)
	End Sub

	''' <summary>
	''' Runs the focus-loss handlers first, so a size or spacing value that was typed but not yet
	''' committed is applied to the working copy and counts as a change. It then returns True if the
	''' flag is set or the trimmed name box differs from the working name, e.g. "Soup " against
	''' "Soup" is no change.
	''' </summary>
	Private Function UnsavedChanges() As Boolean
		If _displayTicket.Style IsNot Nothing Then
			NameFontSizeComboBox_LostKeyboardFocus()
			HeadingFontSizeComboBox_LostKeyboardFocus()
			TextFontSizeComboBox_LostKeyboardFocus()
			SectionSpacingTextBox_LostKeyboardFocus()
			CategorySpacingTextBox_LostKeyboardFocus()
			ParagraphSpacingTextBox_LostKeyboardFocus()
			QuantityColumnWidthTextBox_LostKeyboardFocus()
		End If
		If (Not _unsavedChanges) AndAlso
				(_displayTicket.Style Is Nothing OrElse StyleNameTextBox.Text.Trim = _displayTicket.Style.Name) Then
			Return False
		End If
		Return True
	End Function
#End Region

#Region " Handlers "
	''' <summary>
	''' Pending edits are saved first, while _selectedStyleID still names the previously selected
	''' style, because SaveChanges writes to that ID.
	''' </summary>
	Private Sub StyleListBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
		If _forgoUpdate Then
			Return
		End If
		If UnsavedChanges() Then SaveChanges()
		' Can be Nothing when the selection is cleared; then the fields are left as they were.
		Dim selectedListBoxItem As ListBoxItem = CType(StyleListBox.SelectedItem, ListBoxItem)
		If selectedListBoxItem IsNot Nothing Then
			' Prevent additional clicks:
			Me.Cursor = Cursors.Wait
			Try
				Dim selectedStyle As QuabeLix.Database.Settings.Style = CType(selectedListBoxItem.Tag, QuabeLix.Database.Settings.Style)
				' A copy, so edits stay out of the stored style until SaveChanges.
				_displayTicket.Style = selectedStyle.Copy()
				StyleNameTextBox.Text = selectedStyle.Name
				' Setting Text on the family boxes fires their ValueChanged watchers, which set
				' the unsaved flag; clearing the flag further down undoes that.
				NameFontFamilyComboBox.Text = selectedStyle.NameFontFamily.ToString()
				HeadingFontFamilyComboBox.Text = selectedStyle.HeadingFontFamily.ToString()
				TextFontFamilyComboBox.Text = selectedStyle.TextFontFamily.ToString()
				NameFontSizeComboBox.Text = selectedStyle.NameFontSize.ToString()
				HeadingFontSizeComboBox.Text = selectedStyle.HeadingFontSize.ToString()
				TextFontSizeComboBox.Text = selectedStyle.TextFontSize.ToString()
				SectionSpacingTextBox.Text = selectedStyle.SectionSpacing.ToString()
				CategorySpacingTextBox.Text = selectedStyle.CategorySpacing.ToString()
				ParagraphSpacingTextBox.Text = selectedStyle.ParagraphSpacing.ToString()
				QuantityColumnWidthTextBox.Text = selectedStyle.QuantityColumnWidth.ToString()
				' Read-only styles can be viewed and previewed but not edited or deleted.
				EditGrid.IsEnabled = Not selectedStyle.IsReadOnly
				DeleteButton.IsEnabled = Not selectedStyle.IsReadOnly
				ResetButton.IsEnabled = False
				_unsavedChanges = False
				_selectedStyleID = selectedStyle.StyleID
				' Stored so that Initialize reselects this style next time.
				UserSetting.UserSettings("SelectedStyleID").IntegerValue = selectedStyle.StyleID
				UserSetting.UserSettings("SelectedStyleID").Update()
				_recipeDisplayPanel.Refresh(_displayTicket)
			Finally
				Me.Cursor = Cursors.Arrow
			End Try
		End If
	End Sub

	''' <summary>
	''' Picks the first free name, comparing against trimmed existing names. With "New Style" and
	''' "New Style (2)" taken, the loop tries "(2)", finds it taken, moves to 3, and settles on "New
	''' Style (3)".
	''' </summary>
	Private Sub NewButton_Click()
		Dim nameTaken As Boolean = False
		For Each existingStyle As QuabeLix.Database.Settings.Style In QuabeLix.Database.Settings.Style.Styles.Values
			If existingStyle.Name.Trim = "New Style" Then
				nameTaken = True
				Exit For
			End If
		Next
		Dim newStyleName As String
		If nameTaken Then
			Dim counter As Integer = 2
			newStyleName = ""
			While nameTaken
				newStyleName = "New Style (" & counter & ")"
				nameTaken = False
				For Each existingStyle As QuabeLix.Database.Settings.Style In QuabeLix.Database.Settings.Style.Styles.Values
					If existingStyle.Name.Trim = newStyleName Then
						nameTaken = True
						counter += 1
						Exit For
					End If
				Next
			End While
		Else
			newStyleName = "New Style"
		End If

		' Saving first writes the current edits into the stored style, so the clone below includes
		' them.
		If UnsavedChanges() Then SaveChanges()

		' New Style is cloned from the currently selected style (whether standard or user):
		Dim selectedListBoxItem As ListBoxItem = CType(StyleListBox.SelectedItem, ListBoxItem)
		Dim selectedStyle As QuabeLix.Database.Settings.Style = CType(selectedListBoxItem.Tag, QuabeLix.Database.Settings.Style)
		Dim newStyle As QuabeLix.Database.Settings.Style = selectedStyle.Copy()
		newStyle.Name = newStyleName
		newStyle.Insert()
		_displayTicket.Style = newStyle.Copy()
		' The box shows the new name, so the selection change below finds nothing to save.
		StyleNameTextBox.Text = newStyle.Name
		Dim newListBoxItem As New ListBoxItem()
		newListBoxItem.Content = newStyle.Name
		newListBoxItem.Tag = newStyle
		' Adding the item and then selecting it loads the new style through the selection handler.
		StyleListBox.Items.Add(newListBoxItem)
		StyleListBox.SelectedItem = newListBoxItem
		' Apply alphabetical sort to the style list box:
		StyleListBox.Items.SortDescriptions.Clear()
		' Re-sorting puts the new name in its alphabetical place.
		StyleListBox.Items.SortDescriptions.Add(New SortDescription("Content", ListSortDirection.Ascending))
	End Sub

	''' <summary>
	''' Runs only after the user confirms. Removal happens inside a settings database transaction,
	''' and any exception rolls it back without being rethrown.
	''' </summary>
	Private Sub DeleteButton_Click()
		Dim deleteConfirmation As New ConfirmationBox("Delete Style", "Are you sure you want to delete " & StyleNameTextBox.Text.Trim & "?", "Delete", True)
		deleteConfirmation.Owner = _owner
		If deleteConfirmation.ShowDialog().GetValueOrDefault() Then
			Try
				Common.SettingsDatabase.BeginTransaction()
				Dim selectedListBoxItem As ListBoxItem = CType(StyleListBox.SelectedItem, ListBoxItem)
				' The style is fetched from Style.Styles by the tagged style's ID, so the instance
				' in the dictionary is the one deleted.
				Dim selectedStyle As QuabeLix.Database.Settings.Style = QuabeLix.Database.Settings.Style.Styles(CType(selectedListBoxItem.Tag, QuabeLix.Database.Settings.Style).StyleID)
				selectedStyle.DeleteIfNotReadOnly()
				' Cleared before the selection moves, so the selection change that follows does
				' not try to save the deleted style.
				_unsavedChanges = False
				ResetButton.IsEnabled = False
				StyleListBox.Items.Remove(selectedListBoxItem)
				' Selecting the first remaining item loads that style into the fields and the
				' preview.
				StyleListBox.SelectedIndex = 0
				Common.SettingsDatabase.CommitTransaction()
			Catch ex As Exception
				Common.SettingsDatabase.RollbackTransaction()
			End Try
		End If
	End Sub

	''' <summary>
	''' Throws away all unsaved edits to the selected style.
	''' </summary>
	Private Sub ResetButton_Click()
		DiscardChanges()
	End Sub

	''' <summary>
	''' Lets the hosting window store pending edits, including values typed but not yet committed,
	''' before the panel goes away.
	''' </summary>
	Public Sub SaveBeforeClosing()
		If UnsavedChanges() Then SaveChanges()
	End Sub

	''' <summary>
	''' Copies the working copy into the stored style under _selectedStyleID, takes the trimmed name
	''' from the box, and persists it with Update.
	''' </summary>
	Private Sub SaveChanges()
		Dim storedStyle As QuabeLix.Database.Settings.Style = QuabeLix.Database.Settings.Style.Styles(_selectedStyleID)
		storedStyle.CopyFrom(_displayTicket.Style)
		storedStyle.Name = StyleNameTextBox.Text.Trim()
		storedStyle.Update()
		' Keeps the working name equal to the stored name, so UnsavedChanges does not report the
		' same rename again.
		_displayTicket.Style.Name = storedStyle.Name
		_unsavedChanges = False
		ResetButton.IsEnabled = False
	End Sub

	''' <summary>
	''' Restores the working copy and every field from the stored style, then rebuilds the list so a
	''' rename shown only in the list reverts too.
	''' </summary>
	Private Sub DiscardChanges()
		Dim selectedListBoxItem As ListBoxItem = CType(StyleListBox.SelectedItem, ListBoxItem)
		Dim selectedStyle As QuabeLix.Database.Settings.Style = CType(selectedListBoxItem.Tag, QuabeLix.Database.Settings.Style)
		_displayTicket.Style = selectedStyle.Copy()
		StyleNameTextBox.Text = selectedStyle.Name
		NameFontFamilyComboBox.Text = selectedStyle.NameFontFamily.ToString()
		HeadingFontFamilyComboBox.Text = selectedStyle.HeadingFontFamily.ToString()
		TextFontFamilyComboBox.Text = selectedStyle.TextFontFamily.ToString()
		NameFontSizeComboBox.Text = selectedStyle.NameFontSize.ToString()
		HeadingFontSizeComboBox.Text = selectedStyle.HeadingFontSize.ToString()
		TextFontSizeComboBox.Text = selectedStyle.TextFontSize.ToString()
		SectionSpacingTextBox.Text = selectedStyle.SectionSpacing.ToString()
		CategorySpacingTextBox.Text = selectedStyle.CategorySpacing.ToString()
		ParagraphSpacingTextBox.Text = selectedStyle.ParagraphSpacing.ToString()
		QuantityColumnWidthTextBox.Text = selectedStyle.QuantityColumnWidth.ToString()
		' Cleared after the family boxes are reset, since setting their Text fires watchers that
		' set the flag.
		_unsavedChanges = False
		ResetButton.IsEnabled = False

		_forgoUpdate = True

		' Populate style list box with System & User styles in the order they appear in their respective dictionaries:
		Dim reselectedListBoxItem As ListBoxItem = Nothing
		' Clearing and refilling the list would change the selection, which _forgoUpdate keeps
		' from reaching the selection handler.
		StyleListBox.Items.Clear()
		For Each existingStyle As QuabeLix.Database.Settings.Style In QuabeLix.Database.Settings.Style.Styles.Values
			Dim styleListBoxItem As New ListBoxItem()
			styleListBoxItem.Content = existingStyle.Name
			styleListBoxItem.Tag = existingStyle
			StyleListBox.Items.Add(styleListBoxItem)
			If existingStyle.StyleID = _selectedStyleID Then reselectedListBoxItem = styleListBoxItem
		Next
		If reselectedListBoxItem IsNot Nothing Then
			StyleListBox.SelectedItem = reselectedListBoxItem
		Else
			StyleListBox.SelectedIndex = 0
		End If

		' Apply alphabetical sort to the style list box:
		StyleListBox.Items.SortDescriptions.Clear()
		StyleListBox.Items.SortDescriptions.Add(New SortDescription("Content", ListSortDirection.Ascending))

		_forgoUpdate = False
		' Refreshed here because the suppressed selection handler did not do it.
		_recipeDisplayPanel.Refresh(_displayTicket)
	End Sub

	Private Sub StyleNameTextBox_LostKeyboardFocus(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
		' An empty or blank box restores the current name, as does a name that differs only by
		' outer spaces.
		If StyleNameTextBox.Text.Trim() = "" Then
			StyleNameTextBox.Text = _displayTicket.Style.Name
		ElseIf _displayTicket.Style.Name = StyleNameTextBox.Text.Trim() Then
			StyleNameTextBox.Text = _displayTicket.Style.Name
		Else
			' A real rename changes only the working copy. The stored style keeps its old name
			' until SaveChanges, e.g. typing " Soup " over "Stew" sets the working name to "Soup".
			_displayTicket.Style.Name = StyleNameTextBox.Text.Trim()
			StyleNameTextBox.Text = _displayTicket.Style.Name
			_unsavedChanges = True
			ResetButton.IsEnabled = True

			_forgoUpdate = True

			' Update the style name in the style list box:
			Dim selectedListBoxItem As ListBoxItem = Nothing
			StyleListBox.Items.Clear()
			For Each existingStyle As QuabeLix.Database.Settings.Style In QuabeLix.Database.Settings.Style.Styles.Values
				Dim styleListBoxItem As New ListBoxItem()
				styleListBoxItem.Content = existingStyle.Name
				styleListBoxItem.Tag = existingStyle
				StyleListBox.Items.Add(styleListBoxItem)
				If existingStyle.StyleID = _selectedStyleID Then
					selectedListBoxItem = styleListBoxItem
					' The stored style still has the old name, so the selected item shows the
					' working name instead.
					styleListBoxItem.Content = _displayTicket.Style.Name
				End If
			Next
			If selectedListBoxItem IsNot Nothing Then
				StyleListBox.SelectedItem = selectedListBoxItem
			Else
				StyleListBox.SelectedIndex = 0
			End If

			' Apply alphabetical sort to the style list box:
			StyleListBox.Items.SortDescriptions.Clear()
			' Re-sorting moves the renamed item to its alphabetical place.
			StyleListBox.Items.SortDescriptions.Add(New SortDescription("Content", ListSortDirection.Ascending))

			_forgoUpdate = False
		End If
	End Sub

	''' <summary>
	''' Fires on every Text change, including each keystroke while a name is typed and each value
	''' set in code, and builds a FontFamily from whatever text is present.
	''' </summary>
	Private Sub NameFontFamilyComboBox_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		_displayTicket.Style.NameFontFamily = New FontFamily(NameFontFamilyComboBox.Text)
		_unsavedChanges = True
		ResetButton.IsEnabled = True
		_recipeDisplayPanel.Refresh(_displayTicket)
	End Sub

	Private Sub HeadingFontFamilyComboBox_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		_displayTicket.Style.HeadingFontFamily = New FontFamily(HeadingFontFamilyComboBox.Text)
		_unsavedChanges = True
		ResetButton.IsEnabled = True
		_recipeDisplayPanel.Refresh(_displayTicket)
	End Sub

	Private Sub TextFontFamilyComboBox_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
		_displayTicket.Style.TextFontFamily = New FontFamily(TextFontFamilyComboBox.Text)
		_unsavedChanges = True
		ResetButton.IsEnabled = True
		_recipeDisplayPanel.Refresh(_displayTicket)
	End Sub

	''' <summary>
	''' Commits only text that parses to a value above zero and differs from the current size,
	''' capped at 100. For example "150" becomes 100, while "0", "-3" or "abc" just put the current
	''' size back in the box. UnsavedChanges also calls it to flush typed text.
	''' </summary>
	Private Sub NameFontSizeComboBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(NameFontSizeComboBox.Text, value) AndAlso
		   value > 0.0 AndAlso
		   value <> _displayTicket.Style.NameFontSize Then
			value = Math.Min(value, 100)
			_displayTicket.Style.NameFontSize = value
			NameFontSizeComboBox.Text = _displayTicket.Style.NameFontSize.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			NameFontSizeComboBox.Text = _displayTicket.Style.NameFontSize.ToString()
		End If
	End Sub

	''' <summary>
	''' Same rule as the name size: above zero, capped at 100, anything else restores the current
	''' value.
	''' </summary>
	Private Sub HeadingFontSizeComboBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(HeadingFontSizeComboBox.Text, value) AndAlso
		   value > 0.0 AndAlso
		   value <> _displayTicket.Style.HeadingFontSize Then
			value = Math.Min(value, 100)
			_displayTicket.Style.HeadingFontSize = value
			HeadingFontSizeComboBox.Text = _displayTicket.Style.HeadingFontSize.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			HeadingFontSizeComboBox.Text = _displayTicket.Style.HeadingFontSize.ToString()
		End If
	End Sub

	''' <summary>
	''' Same rule as the name size: above zero, capped at 100, anything else restores the current
	''' value.
	''' </summary>
	Private Sub TextFontSizeComboBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(TextFontSizeComboBox.Text, value) AndAlso
		   value > 0.0 AndAlso
		   value <> _displayTicket.Style.TextFontSize Then
			value = Math.Min(value, 100)
			_displayTicket.Style.TextFontSize = value
			TextFontSizeComboBox.Text = _displayTicket.Style.TextFontSize.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			TextFontSizeComboBox.Text = _displayTicket.Style.TextFontSize.ToString()
		End If
	End Sub

	''' <summary>
	''' Spacing may be zero, unlike sizes, and is capped at 500. For example "600" becomes 500,
	''' while "-5" restores the current value.
	''' </summary>
	Private Sub SectionSpacingTextBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(SectionSpacingTextBox.Text, value) AndAlso
		   value >= 0.0 AndAlso
		   value <> _displayTicket.Style.SectionSpacing Then
			value = Math.Min(value, 500)
			_displayTicket.Style.SectionSpacing = value
			SectionSpacingTextBox.Text = _displayTicket.Style.SectionSpacing.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			SectionSpacingTextBox.Text = _displayTicket.Style.SectionSpacing.ToString()
		End If
	End Sub

	''' <summary>
	''' Same rule as section spacing: zero or more, capped at 500.
	''' </summary>
	Private Sub CategorySpacingTextBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(CategorySpacingTextBox.Text, value) AndAlso
		   value >= 0.0 AndAlso
		   value <> _displayTicket.Style.CategorySpacing Then
			value = Math.Min(value, 500)
			_displayTicket.Style.CategorySpacing = value
			CategorySpacingTextBox.Text = _displayTicket.Style.CategorySpacing.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			CategorySpacingTextBox.Text = _displayTicket.Style.CategorySpacing.ToString()
		End If
	End Sub

	''' <summary>
	''' Same rule as section spacing: zero or more, capped at 500.
	''' </summary>
	Private Sub ParagraphSpacingTextBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(ParagraphSpacingTextBox.Text, value) AndAlso
		   value >= 0.0 AndAlso
		   value <> _displayTicket.Style.ParagraphSpacing Then
			value = Math.Min(value, 500)
			_displayTicket.Style.ParagraphSpacing = value
			ParagraphSpacingTextBox.Text = _displayTicket.Style.ParagraphSpacing.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			ParagraphSpacingTextBox.Text = _displayTicket.Style.ParagraphSpacing.ToString()
		End If
	End Sub

	''' <summary>
	''' Same rule as the spacings: zero or more, capped at 500, anything else restores the current
	''' width.
	''' </summary>
	Private Sub QuantityColumnWidthTextBox_LostKeyboardFocus()
		Dim value As Double
		If Double.TryParse(QuantityColumnWidthTextBox.Text, value) AndAlso
		   value >= 0.0 AndAlso
		   value <> _displayTicket.Style.QuantityColumnWidth Then
			value = Math.Min(value, 500)
			_displayTicket.Style.QuantityColumnWidth = value
			QuantityColumnWidthTextBox.Text = _displayTicket.Style.QuantityColumnWidth.ToString()
			_unsavedChanges = True
			ResetButton.IsEnabled = True
			_recipeDisplayPanel.Refresh(_displayTicket)
		Else
			QuantityColumnWidthTextBox.Text = _displayTicket.Style.QuantityColumnWidth.ToString()
		End If
	End Sub
#End Region

End Class
