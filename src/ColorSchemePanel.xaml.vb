' A WPF user control that lets the user pick, rename, create, delete and recolor color schemes
' while a recipe panel previews the result. Initialize must run first: it stores the display
' ticket, preview panel and owner window, fills the list from the shared ColorScheme.ColorSchemes
' collection, and selects the scheme whose ID is kept in the user setting. Edits go into a copy
' held by the display ticket, and SaveChanges writes that copy back to the stored scheme. This
' happens before the selection moves, before a new scheme is made, or when the host calls
' SaveBeforeClosing. While the list is rebuilt, _forgoUpdate is set so the selection handler
' neither saves nor reloads.
Imports System.Windows
Imports System.Windows.Controls
Imports QuabeLix.Database.Settings

Public Class ColorSchemePanel
    Inherits UserControl

    ''' <summary>
    ''' Set by color and name edits and cleared by selecting, saving, discarding or deleting;
    ''' UnsavedChanges also compares the name box against the ticket, so the flag alone is not the
    ''' whole test.
    ''' </summary>
    Private _unsavedChanges As Boolean
    ''' <summary>
    ''' ID of the stored scheme that SaveChanges overwrites; it only moves to a new scheme near the
    ''' end of the selection handler, after pending edits have been saved.
    ''' </summary>
    Private _selectedColorSchemeID As Integer

    Private _recipeDisplayPanel As RecipeDisplayPanel

    Private _displayTicket As DisplayTicket

    Private _owner As Window

    ''' <summary>
    ''' True only while the list is being cleared and refilled, so the selection changes those
    ''' rebuilds raise return at once.
    ''' </summary>
    Private _forgoUpdate As Boolean = False

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub Initialize(rdp As RecipeDisplayPanel, dt As DisplayTicket, owner As Window)

        _unsavedChanges = False
        ' The stored setting decides the first selection, so the panel reopens on the scheme
        ' chosen last time.
        _selectedColorSchemeID = UserSetting.UserSettings.Item("SelectedColorSchemeID").IntegerValue
        _displayTicket = dt
        _recipeDisplayPanel = rdp
        _owner = owner

        ' Filling the box from the ticket before anything is selected means the selection raised
        ' below compares equal names and saves nothing, unless the ticket's name differs from the
        ' box.
        ColorSchemeNameTextBox.Text = dt.ColorScheme.Name

        Dim selectedItem As ListBoxItem = Nothing


        For Each cs As ColorScheme In ColorScheme.ColorSchemes.Values

            Dim lbi As New ListBoxItem()

            lbi.Content = cs.Name
            lbi.Tag = cs

            ColorSchemeListBox.Items.Add(lbi)

            If cs.ColorSchemeID = _selectedColorSchemeID Then
                selectedItem = lbi
            End If

        Next

        If selectedItem IsNot Nothing Then
            ' Selecting here raises SelectionChanged, which paints the swatches, persists the ID
            ' and refreshes the preview.
            ColorSchemeListBox.SelectedItem = selectedItem
        Else
            ' The stored ID is not in the collection, so the first item added, in collection
            ' order, is chosen.
            ColorSchemeListBox.SelectedIndex = 0
        End If

        ' Sorting is applied after selecting, so index 0 above means collection order, not the
        ' alphabetically first name.
        ColorSchemeListBox.Items.SortDescriptions.Clear()
        ColorSchemeListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending))

        ColorSchemeListBox.Focus()

    End Sub

    ''' <summary>
    ''' Reports a pending change when the flag is set or the trimmed box differs from the ticket's
    ''' name; a Nothing scheme counts as none. Example: ticket "Dark" and box " Dark " trim equal,
    ''' so False.
    ''' </summary>
    Private Function UnsavedChanges() As Boolean

        If _unsavedChanges Then
            Return True
        End If

        If _displayTicket.ColorScheme Is Nothing OrElse ColorSchemeNameTextBox.Text.Trim = _displayTicket.ColorScheme.Name Then
            Return False
        End If

        Return True

    End Function

    Private Sub ColorSchemeListBox_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        If _forgoUpdate Then
            Return
        End If

        ' This must come before the new item is read, because SaveChanges still sees the previous
        ' scheme's ID, ticket copy and name box here.
        If UnsavedChanges() Then
            SaveChanges()
        End If

        Dim lbi As ListBoxItem = ColorSchemeListBox.SelectedItem

        If lbi IsNot Nothing Then

            Dim cs = CType(lbi.Tag, ColorScheme)
            ' The ticket gets a copy, so color edits never touch the stored scheme until
            ' SaveChanges copies them back.
            _displayTicket.ColorScheme = cs.Copy()

            ColorSchemeNameTextBox.Text = cs.Name

            'Name Color
            NameColorBorder.Background = cs.NameColor.GetDisplayBrush()

            'Heading Color
            HeadingColorBorder.Background = cs.HeadingColor.GetDisplayBrush()

            'Information Heading Color
            InformationHeadingColorBorder.Background = cs.InformationHeadingColor.GetDisplayBrush()

            'Text Color
            TextColorBorder.Background = cs.TextColor.GetDisplayBrush()

            'Ingredient Highlight Color
            IngredientHighlightColorBorder.Background = cs.IngredientHighlightColor.GetDisplayBrush()

            'Background Color
            BackgroundColorBorder.Background = cs.BackgroundColor.GetDisplayBrush()

            'Information Box Border Color
            InformationBoxBorderColorBorder.Background = cs.InformationBoxBorderColor.GetDisplayBrush()


            ' Read-only schemes can still be selected and previewed, but their editing controls
            ' and Delete stay disabled.
            EditGrid.IsEnabled = Not (cs.IsReadOnly)
            DeleteButton.IsEnabled = Not (cs.IsReadOnly)

            ResetButton.IsEnabled = False

            _unsavedChanges = False

            _selectedColorSchemeID = cs.ColorSchemeID

            ' The setting is written and updated on every selection, so the choice survives a
            ' restart even if nothing is saved.
            UserSetting.UserSettings.Item("SelectedColorSchemeID").IntegerValue = cs.ColorSchemeID
            UserSetting.UserSettings.Item("SelectedColorSchemeID").Update()

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    ''' <summary>
    ''' Picks the first free name: "New Color Scheme", else "(2)", "(3)" and so on. Example: if the
    ''' plain name and "(2)" exist, the loop tries (2), finds it, moves to 3, finds (3) free and
    ''' uses it. Stored names are trimmed before comparing.
    ''' </summary>
    Private Sub NewButton_Click()

        Dim lookingForName As Boolean = False

        For Each scheme In ColorScheme.ColorSchemes.Values

            If scheme.Name.Trim = "New Color Scheme" Then
                lookingForName = True
                Exit For
            End If

        Next

        Dim newName As String

        If lookingForName Then

            Dim index As Integer = 2

            newName = ""

            Do While lookingForName

                newName = "New Color Scheme (" & index & ")"

                lookingForName = False

                For Each scheme In ColorScheme.ColorSchemes.Values

                    If scheme.Name.Trim = newName Then
                        lookingForName = True
                        index += 1
                        Exit For
                    End If

                Next

            Loop

        Else
            newName = "New Color Scheme"
        End If

        ' Pending edits are saved first, so the copy below starts from the selected scheme's saved
        ' colors.
        If UnsavedChanges() Then
            SaveChanges()
        End If

        Dim lbi As ListBoxItem = ColorSchemeListBox.SelectedItem
        Dim cs As ColorScheme = lbi.Tag

        Dim newCS = cs.Copy()
        newCS.Name = newName
        ' The new scheme is persisted before it enters the list, so the selection change below can
        ' store its ID in the user setting.
        newCS.Insert()

        _displayTicket.ColorScheme = newCS.Copy()
        ' The box shows the new name, so the selection change below finds nothing to save.
        ColorSchemeNameTextBox.Text = newCS.Name

        Dim newLBI As New ListBoxItem()

        newLBI.Content = newCS.Name
        newLBI.Tag = newCS

        ColorSchemeListBox.Items.Add(newLBI)
        ' Selecting the new item runs SelectionChanged, which loads it into the ticket, repaints,
        ' records its ID and refreshes the preview.
        ColorSchemeListBox.SelectedItem = newLBI

        ColorSchemeListBox.Items.SortDescriptions.Clear()
        ColorSchemeListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending))

    End Sub

    Private Sub DeleteButton_Click()

        Dim confirm As New ConfirmationBox("Delete Color Scheme", "Are you sure you want to delete " & ColorSchemeNameTextBox.Text.Trim & "?", "Delete", True)
        confirm.Owner = _owner

        If confirm.ShowDialog() Then

            Try

                ' Deletion and the list update share one transaction; any exception rolls it back
                ' and is not rethrown.
                Common.SettingsDatabase.BeginTransaction()

                Dim lbi As ListBoxItem = ColorSchemeListBox.SelectedItem
                ' The scheme is looked up in the shared collection by the tag's ID rather than
                ' used from the tag directly.
                Dim cs As ColorScheme = ColorScheme.ColorSchemes.Item(CType(lbi.Tag, ColorScheme).ColorSchemeID)
                cs.DeleteIfNotPersistent()

                ' The flag is cleared before the item is removed, so the selection changes raised
                ' by the removal and by choosing index 0 do not save through the flag.
                _unsavedChanges = False
                ResetButton.IsEnabled = False

                ColorSchemeListBox.Items.Remove(lbi)
                ColorSchemeListBox.SelectedIndex = 0

                Common.SettingsDatabase.CommitTransaction()

            Catch e As Exception
                Common.SettingsDatabase.RollbackTransaction()
            End Try

        End If

    End Sub

    Private Sub ResetButton_Click()

        DiscardChanges()

    End Sub

    ''' <summary>
    ''' Public so the host can push pending edits to the store before the panel goes away.
    ''' </summary>
    Public Sub SaveBeforeClosing()

        If UnsavedChanges() Then
            SaveChanges()
        End If

    End Sub

    Private Sub SaveChanges()

        ' Requires _selectedColorSchemeID to be a key in ColorSchemes; the stored scheme takes
        ' every value from the ticket copy, then the trimmed box name.
        Dim cs = ColorScheme.ColorSchemes.Item(_selectedColorSchemeID)

        cs.CopyFrom(_displayTicket.ColorScheme)
        cs.Name = ColorSchemeNameTextBox.Text.Trim

        cs.Update()

        ' Keeping the ticket's name equal to the saved name makes UnsavedChanges report False
        ' afterward.
        _displayTicket.ColorScheme.Name = cs.Name

        _unsavedChanges = False
        ResetButton.IsEnabled = False


    End Sub

    ''' <summary>
    ''' Reloads the ticket from the selected item's scheme, repaints every swatch, then rebuilds the
    ''' list so a pending rename shown in the list goes back to the stored name.
    ''' </summary>
    Private Sub DiscardChanges()

        Dim lbi As ListBoxItem = ColorSchemeListBox.SelectedItem
        Dim cs As ColorScheme = lbi.Tag

        _displayTicket.ColorScheme = cs.Copy()

        ColorSchemeNameTextBox.Text = cs.Name

        'Name Color
        NameColorBorder.Background = cs.NameColor.GetDisplayBrush()

        'Heading Color
        HeadingColorBorder.Background = cs.HeadingColor.GetDisplayBrush()

        'Information Heading Color
        InformationHeadingColorBorder.Background = cs.InformationHeadingColor.GetDisplayBrush()

        'Text Color
        TextColorBorder.Background = cs.TextColor.GetDisplayBrush()

        'Ingredient Highlight Color
        IngredientHighlightColorBorder.Background = cs.IngredientHighlightColor.GetDisplayBrush()

        'Background Color
        BackgroundColorBorder.Background = cs.BackgroundColor.GetDisplayBrush()

        'Information Box Border Color
        InformationBoxBorderColorBorder.Background = cs.InformationBoxBorderColor.GetDisplayBrush()


        _unsavedChanges = False
        ResetButton.IsEnabled = False

        ' Without this, reselecting during the rebuild would run SelectionChanged and could save
        ' the edits being discarded.
        _forgoUpdate = True

        Dim selectedItem As ListBoxItem = Nothing

        ColorSchemeListBox.Items.Clear()

        For Each scheme In ColorScheme.ColorSchemes.Values

            Dim schemeListBoxItem As New ListBoxItem()

            schemeListBoxItem.Content = scheme.Name
            schemeListBoxItem.Tag = scheme

            ColorSchemeListBox.Items.Add(schemeListBoxItem)

            If scheme.ColorSchemeID = _selectedColorSchemeID Then
                selectedItem = schemeListBoxItem
            End If

        Next

        If selectedItem IsNot Nothing Then
            ColorSchemeListBox.SelectedItem = selectedItem
        Else
            ColorSchemeListBox.SelectedIndex = 0
        End If

        ColorSchemeListBox.Items.SortDescriptions.Clear()
        ColorSchemeListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending))

        _forgoUpdate = False

        ' Refreshed by hand because the suppressed selection change did not refresh the preview.
        _recipeDisplayPanel.Refresh(_displayTicket)

    End Sub

    ''' <summary>
    ''' Each color button follows this pattern: the dialog gets a clone of the ticket's color, and
    ''' only on OK is a clone of its choice stored in the ticket copy. Then the swatch is repainted,
    ''' the change marked unsaved, Reset enabled and the preview refreshed.
    ''' </summary>
    Private Sub NameColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.NameColor.Clone(), "Recipe Name Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.NameColor = cw.SelectedColor.Clone()
            NameColorBorder.Background = _displayTicket.ColorScheme.NameColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the heading color; only the ticket copy changes until SaveChanges runs.
    ''' </summary>
    Private Sub HeadingColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.HeadingColor.Clone(), "Heading Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.HeadingColor = cw.SelectedColor.Clone()
            HeadingColorBorder.Background = _displayTicket.ColorScheme.HeadingColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    Private Sub InformationBoxBorderColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.InformationBoxBorderColor.Clone(), "Information Box Border Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.InformationBoxBorderColor = cw.SelectedColor.Clone()
            InformationBoxBorderColorBorder.Background = _displayTicket.ColorScheme.InformationBoxBorderColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    Private Sub InformationHeadingColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.InformationHeadingColor.Clone(), "Information Heading Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.InformationHeadingColor = cw.SelectedColor.Clone()
            InformationHeadingColorBorder.Background = _displayTicket.ColorScheme.InformationHeadingColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    Private Sub TextColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.TextColor.Clone(), "Text Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.TextColor = cw.SelectedColor.Clone()
            TextColorBorder.Background = _displayTicket.ColorScheme.TextColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    Private Sub IngredientHighlightColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.IngredientHighlightColor.Clone(), "Ingredient Highlight Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.IngredientHighlightColor = cw.SelectedColor.Clone()
            IngredientHighlightColorBorder.Background = _displayTicket.ColorScheme.IngredientHighlightColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the background color, which the preview shows at once through Refresh.
    ''' </summary>
    Private Sub BackgroundColorButton_Click()

        Dim cw As New ColorsWindow(_displayTicket.ColorScheme.BackgroundColor.Clone(), "Background Color")
        cw.Owner = _owner

        If cw.ShowDialog Then

            _displayTicket.ColorScheme.BackgroundColor = cw.SelectedColor.Clone()
            BackgroundColorBorder.Background = _displayTicket.ColorScheme.BackgroundColor.GetDisplayBrush()

            _unsavedChanges = True
            ResetButton.IsEnabled = True

            _recipeDisplayPanel.Refresh(_displayTicket)

        End If

    End Sub

    Private Sub ColorSchemeNameTextBox_LostKeyboardFocus(sender As System.Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)

        ' An empty or blank box falls back to the current name. An unchanged name, after
        ' trimming, only rewrites the box with the stored spelling.
        If ColorSchemeNameTextBox.Text.Trim() = "" Then
            ColorSchemeNameTextBox.Text = _displayTicket.ColorScheme.Name
        ElseIf _displayTicket.ColorScheme.Name = ColorSchemeNameTextBox.Text.Trim() Then
            ColorSchemeNameTextBox.Text = _displayTicket.ColorScheme.Name
        Else
            ' The rename goes only to the ticket copy; the stored scheme keeps its old name until
            ' SaveChanges. Example: renaming "Dark" to "Zebra" makes the ticket "Zebra" while the
            ' stored scheme stays "Dark".
            _displayTicket.ColorScheme.Name = ColorSchemeNameTextBox.Text.Trim()
            ColorSchemeNameTextBox.Text = _displayTicket.ColorScheme.Name
            _unsavedChanges = True
            ResetButton.IsEnabled = True

            ' The list is rebuilt so the renamed item re-sorts under its new name; suppressing the
            ' handler keeps the reselection from saving or reloading the old name.
            _forgoUpdate = True

            Dim selectedItem As ListBoxItem = Nothing

            ColorSchemeListBox.Items.Clear()

            For Each cs In ColorScheme.ColorSchemes.Values

                Dim lbi As New ListBoxItem()

                lbi.Content = cs.Name
                lbi.Tag = cs

                ColorSchemeListBox.Items.Add(lbi)

                If cs.ColorSchemeID = _selectedColorSchemeID Then
                    selectedItem = lbi
                    ' Only the selected item shows the pending name; every other item shows its
                    ' stored name.
                    lbi.Content = _displayTicket.ColorScheme.Name
                End If

            Next

            If selectedItem IsNot Nothing Then
                ColorSchemeListBox.SelectedItem = selectedItem
            Else
                ColorSchemeListBox.SelectedIndex = 0
            End If

            ColorSchemeListBox.Items.SortDescriptions.Clear()
            ColorSchemeListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Content", System.ComponentModel.ListSortDirection.Ascending))

            _forgoUpdate = False


        End If

    End Sub

End Class
