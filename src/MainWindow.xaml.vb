' Code-behind for the main window of a recipe program. On load it builds one display ticket and
' the window layout from user settings, and on close it saves the layout back. It connects the
' recipe selector, meal planner and recipe display panels so that a selection in any of them
' reaches the others. Edits such as import, delete and the toggles are built as layers of edit
' commands and registered with the application's global undo provider. Shared routed commands are
' enabled or disabled by CanExecute handlers, and every one of those handlers turns its commands
' off while the print grid is showing.
Imports System.ComponentModel
Imports QuabeLix.Utilities
Imports QuabeLix.Database
Imports QuabeLix.Database.Settings
Imports QuabeLix.Database.Library
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Xps
Imports System.IO.Packaging
Imports System.IO
Imports Microsoft.Win32

Partial Public Class MainWindow

#Region "Command Declaration"

    ''' <summary>
    ''' Shared routed command objects, one per action; each instance is the identity that command
    ''' bindings match on.
    ''' </summary>
    Public Shared NewRecipeCommand As New RoutedCommand
    Public Shared EditRecipeCommand As New RoutedCommand
    Public Shared DeleteRecipeCommand As New RoutedCommand
    Public Shared ToggleTrySoonRecipeCommand As New RoutedCommand
    Public Shared TogglePreparedRecipeCommand As New RoutedCommand
    Public Shared ToggleFavoriteRecipeCommand As New RoutedCommand
    Public Shared ToggleRecipeViewCommand As New RoutedCommand
    Public Shared ToggleMealPlannerCommand As New RoutedCommand

    ''' <summary>
    ''' One add and one remove command per meal-planner day; the handlers near the end pass each one
    ''' to the matching AddDayN or RemoveDayN method on the planner panel.
    ''' </summary>
    Public Shared AddDay1Command As New RoutedCommand
    Public Shared AddDay2Command As New RoutedCommand
    Public Shared AddDay3Command As New RoutedCommand
    Public Shared AddDay4Command As New RoutedCommand
    Public Shared AddDay5Command As New RoutedCommand
    Public Shared AddDay6Command As New RoutedCommand
    Public Shared AddDay7Command As New RoutedCommand

    Public Shared RemoveDay1Command As New RoutedCommand
    Public Shared RemoveDay2Command As New RoutedCommand
    Public Shared RemoveDay3Command As New RoutedCommand
    Public Shared RemoveDay4Command As New RoutedCommand
    Public Shared RemoveDay5Command As New RoutedCommand
    Public Shared RemoveDay6Command As New RoutedCommand
    Public Shared RemoveDay7Command As New RoutedCommand

#End Region

    ''' <summary>
    ''' Built once in MainWindow_Loaded and handed to the display panel, the print panel and the
    ''' display options dialog; the recipe is redrawn with this ticket after the options dialog
    ''' closes.
    ''' </summary>
    Private _displayTicket As DisplayTicket
    Public ReadOnly Property DisplayTicket() As DisplayTicket
        Get
            Return _displayTicket
        End Get
    End Property

    ''' <summary>
    ''' Stays False until every panel is initialized, so selection-change events raised during
    ''' start-up are ignored by MyRecipeSelector_SelectedRecipeIDChanged.
    ''' </summary>
    Private _isLoaded As Boolean

    Private Sub ShowHelp()
        ' Not implemented yet.
    End Sub

    ''' <summary>
    ''' Start-up: builds the display ticket from the settings, restores the saved layout, fills the
    ''' panels and shows the first recipe.
    ''' </summary>
    Private Sub MainWindow_Loaded()
        ' The style and color scheme are looked up by the saved IDs and copied, so changes made
        ' through the ticket do not alter the shared Styles and ColorSchemes entries; the Show
        ' flags at the end are always set True here instead of being read from settings.
        Me.Title = My.Application.ApplicationName
        _displayTicket = New DisplayTicket With {
            .Style = QuabeLix.Database.Settings.Style.Styles(UserSetting.UserSettings("SelectedStyleID").IntegerValue).Copy,
            .ColorScheme = ColorScheme.ColorSchemes(UserSetting.UserSettings("SelectedColorSchemeID").IntegerValue).Copy,
            .UnitDisplay = CType(UserSetting.UserSettings("SelectedUnitDisplay").IntegerValue, UnitDisplay),
            .ShowIngredientsHeading = UserSetting.UserSettings("ShowIngredientsHeading").BooleanValue,
            .ShowDirectionsHeading = UserSetting.UserSettings("ShowDirectionsHeading").BooleanValue,
            .ShowVariationsHeading = UserSetting.UserSettings("ShowVariationsHeading").BooleanValue,
            .ShowNotesHeading = UserSetting.UserSettings("ShowNotesHeading").BooleanValue,
            .DescriptionItalic = UserSetting.UserSettings("DescriptionItalic").BooleanValue,
            .HighlightIngredients = UserSetting.UserSettings("HighlightIngredients").BooleanValue,
            .IngredientsBold = UserSetting.UserSettings("IngredientsBold").BooleanValue,
            .ShowDescription = True, .ShowVariations = True, .ShowNotes = True, .ShowPhoto = True, .ShowInformationColumn = True}

        ' The saved values come from RestoreBounds on close, so they are the normal-state bounds;
        ' they are applied before maximizing so that un-maximizing returns to them.
        Me.Left = UserSetting.UserSettings("MainWindowLeft").DoubleValue
        Me.Top = UserSetting.UserSettings("MainWindowTop").DoubleValue
        Me.Width = UserSetting.UserSettings("MainWindowWidth").DoubleValue
        Me.Height = UserSetting.UserSettings("MainWindowHeight").DoubleValue
        ' When the saved value is True this raises Menu_View_MealPlanner_Checked, which shows the
        ' planner border and writes the same value back to settings.
        If UserSetting.UserSettings("MainWindowIsMaximized").BooleanValue Then Me.WindowState = Windows.WindowState.Maximized
        ' The planner border starts collapsed, and checking the menu item shows it.
        Me.Menu_View_MealPlanner.IsChecked = UserSetting.UserSettings("ViewWeeklyPlanner").BooleanValue
        ' Any value other than "scroll", including an empty or unknown one, falls back to page
        ' view.
        If UserSetting.UserSettings("RecipeView").TextValue = "scroll" Then MyRecipeDisplayPanel.ScrollView_Click() Else MyRecipeDisplayPanel.PageView_Click()

        ' Order matters: the selector, the planner and the display panel are initialized first,
        ' the flag is set next, and only then does TrySelectFirst cause the first recipe to be
        ' displayed.
        MyRecipeSelector.Initialize()
        MyMealPlannerPanel.Initialize()
        MyRecipeDisplayPanel.Initialize(Me)
        Me._isLoaded = True
        MyRecipeSelector.TrySelectFirst()
    End Sub

    ''' <summary>
    ''' Closing while the print view is visible is cancelled and only returns to the main grid; a
    ''' second close then really closes the window.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Me.RecipePrintGrid.Visibility = Windows.Visibility.Visible Then
            e.Cancel = True
            Me.MyRecipePrintPanel_Cancel()
            Return
        End If

        ' Save the current dimensions.
        If Not Me.RestoreBounds.IsEmpty Then
            UserSetting.UserSettings("MainWindowLeft").DoubleValue = Me.RestoreBounds.X
            UserSetting.UserSettings("MainWindowLeft").Update()
            UserSetting.UserSettings("MainWindowTop").DoubleValue = Me.RestoreBounds.Y
            UserSetting.UserSettings("MainWindowTop").Update()
            UserSetting.UserSettings("MainWindowWidth").DoubleValue = Me.RestoreBounds.Width
            UserSetting.UserSettings("MainWindowWidth").Update()
            UserSetting.UserSettings("MainWindowHeight").DoubleValue = Me.RestoreBounds.Height
            UserSetting.UserSettings("MainWindowHeight").Update()
        End If

        ' Save the window state
        If Me.WindowState = Windows.WindowState.Minimized Then Me.WindowState = Windows.WindowState.Normal
        UserSetting.UserSettings("MainWindowIsMaximized").BooleanValue = (Me.WindowState = Windows.WindowState.Maximized)
        UserSetting.UserSettings("MainWindowIsMaximized").Update()
    End Sub

#Region "Child Control Handlers"

    ''' <summary>
    ''' Keeps the planner's displayed recipe in step with the selector and redraws the display; an
    ''' ID of 0 or less means nothing is selected and the empty view is shown, although the lookup
    ''' still runs with that ID.
    ''' </summary>
    Private Sub MyRecipeSelector_SelectedRecipeIDChanged()
        If Me._isLoaded = False Then Return

        MyMealPlannerPanel.DisplayedRecipeID = MyRecipeSelector.SelectedRecipeID
        Dim selectedRecipe = Recipe.FindByRecipeID(MyRecipeSelector.SelectedRecipeID)

        If MyRecipeSelector.SelectedRecipeID > 0 Then
            MyRecipeDisplayPanel.ViewRecipe(selectedRecipe, Me._displayTicket, False)
        Else
            MyRecipeDisplayPanel.ViewNoRecipe()
        End If
    End Sub

    ''' <summary>
    ''' After an edit, the selector is reset and filtered again because the recipe's name or tags
    ''' may have changed, and the planner refreshes its entries for that ID.
    ''' </summary>
    Private Sub RecipeChanged(ByVal recipeID As Integer)
        Me.MyRecipeSelector.ResetAndRefilter()
        MyMealPlannerPanel.UpdateRecipeID(recipeID)
    End Sub

    ''' <summary>
    ''' Swaps the grids back, which also re-enables the commands gated by the CanExecute handlers
    ''' below.
    ''' </summary>
    Private Sub MyRecipePrintPanel_Cancel()
        Me.RecipePrintGrid.Visibility = Windows.Visibility.Collapsed
        Me.MainGrid.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' A planner selection goes through the selector, whose change event then updates the planner
    ''' and the display, so there is only one path for a selection.
    ''' </summary>
    Private Sub MyMealPlannerPanel_SelectedRecipeIDChanged(ByVal recipeID As Integer)
        MyRecipeSelector.SelectRecipeID(recipeID)
    End Sub

#End Region

    ''' <summary>
    ''' The folder of the first chosen file is remembered only for the lifetime of this window; if
    ''' it is unset or no longer exists, the dialog opens in Documents.
    ''' </summary>
    Private _lastImportDirectory As String
    Private Sub Menu_File_Import_MealMasterAndMasterCookRecipes_Click()
        Dim fileDialog = New OpenFileDialog()
        fileDialog.Title = "Import File"
        fileDialog.Multiselect = True
        fileDialog.InitialDirectory = If(_lastImportDirectory IsNot Nothing AndAlso My.Computer.FileSystem.DirectoryExists(_lastImportDirectory), _lastImportDirectory, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
        fileDialog.Filter = "All Supported Formats (*.mmf, *.mx2)|*.mmf;*.mx2|Meal Master Format (*.mmf)|*.mmf|MasterCook 5+ XML Format (*.mx2)|*.mx2"
        fileDialog.FilterIndex = 0

        If fileDialog.ShowDialog() = True Then
            If fileDialog.FileNames.Count > 0 Then _lastImportDirectory = System.IO.Path.GetDirectoryName(fileDialog.FileNames(0))

            ' The commands below are only added to the undo provider and are not executed here, so
            ' undo and redo act on the import that this dialog performs; the selector is rebuilt
            ' first so the new recipes appear in it.
            Dim dialog = New ImportFileDialog(fileDialog.FileNames)
            dialog.Owner = Me
            If dialog.ShowDialog() Then
                Try
                    Me.Cursor = System.Windows.Input.Cursors.Wait
                    Me.MyRecipeSelector.Initialize()
                    Me.MyRecipeSelector.ResetAndRefilter()

                    ' Layers from the inside out: one add command per recipe plus one command for
                    ' all new tags, grouped under the label "Import Recipes", wrapped in a
                    ' library-database transaction, then a tag refresh, a recipe wrapper and a
                    ' refresh wrapper.
                    Dim commands = New List(Of IEditCommand)
                    For Each recipeID In dialog.ImportedRecipeIDs
                        commands.Add(New Cookbook.AddRecipeEditCommand(recipeID))
                    Next

                    Dim newTags = New List(Of Library.Tag)
                    For Each tagID In dialog.ImportedTagIDs
                        newTags.Add(Library.Tag.Tags(tagID))
                    Next
                    commands.Add(New Cookbook.AddTagsEditCommand(newTags))

                    Dim multiCommand = New QuabeLix.Utilities.MultiEditCommand(commands, "Import Recipes")
                    Dim transCommand = New QuabeLix.Database.TransactionalEditCommand(Library.Common.LibraryDatabase, multiCommand)
                    Dim refreshTagsCommand = New QuabeLix.Utilities.RefreshEditCommand(transCommand, New Cookbook.RefreshRecipeTagsEditCommand(dialog.ImportedRecipeIDs))

                    ' The wrapper takes the first imported ID, or 0 if nothing was imported; for
                    ' example, imported IDs 12 and 13 give 12.
                    Dim recipeCommand = New QuabeLix.Database.WrapperRecipeEditCommand(refreshTagsCommand) With {.RecipeID = If(dialog.ImportedRecipeIDs.Count > 0, dialog.ImportedRecipeIDs(0), 0)}
                    Dim refreshCommand = New QuabeLix.Cookbook.RefreshRecipeEditCommand(recipeCommand)
                    My.Application.GlobalUndoProvider.AddEditCommand(refreshCommand)
                Finally
                    Me.Cursor = System.Windows.Input.Cursors.Arrow

                End Try
            End If
        End If
    End Sub

    Private Sub Menu_File_Exit_Click()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The menu headers join the provider's description to the verb, for example "Undo Import
    ''' Recipes"; with nothing to undo or redo they read just "Undo" or "Redo".
    ''' </summary>
    Private Sub UpdateMenuUndoRedo()
        Dim undoMenuItem = Me.Menu_Edit_Undo
        If My.Application.GlobalUndoProvider.CanUndo Then
            undoMenuItem.Header = "Undo " & My.Application.GlobalUndoProvider.GetUndoDescription
        Else
            undoMenuItem.Header = "Undo"
        End If

        Dim redoMenuItem = Me.Menu_Edit_Redo
        If My.Application.GlobalUndoProvider.CanRedo Then
            redoMenuItem.Header = "Redo " & My.Application.GlobalUndoProvider.GetRedoDescription
        Else
            redoMenuItem.Header = "Redo"
        End If
    End Sub

    ''' <summary>
    ''' The CanUndo and CanRedo checks keep a click on an empty history from doing anything.
    ''' </summary>
    Private Sub Menu_Edit_Undo_Click()
        If My.Application.GlobalUndoProvider.CanUndo Then My.Application.GlobalUndoProvider.Undo()
    End Sub

    Private Sub Menu_Edit_Redo_Click()
        If My.Application.GlobalUndoProvider.CanRedo Then My.Application.GlobalUndoProvider.Redo()
    End Sub

    Private Sub Menu_View_PageView_Click()
        MyRecipeDisplayPanel.PageView_Click()
    End Sub

    Private Sub Menu_View_ScrollView_Click()
        MyRecipeDisplayPanel.ScrollView_Click()
    End Sub

    ''' <summary>
    ''' The visibility of the planner border is also read by the AddDay and RemoveDay CanExecute
    ''' handlers, so hiding the planner turns those commands off.
    ''' </summary>
    Private Sub Menu_View_MealPlanner_Checked()
        Me.MyMealPlannerBorder.Visibility = Windows.Visibility.Visible
        UserSetting.UserSettings("ViewWeeklyPlanner").BooleanValue = True
        UserSetting.UserSettings("ViewWeeklyPlanner").Update()
    End Sub

    Private Sub Menu_View_MealPlanner_Unchecked()
        Me.MyMealPlannerBorder.Visibility = Windows.Visibility.Collapsed
        UserSetting.UserSettings("ViewWeeklyPlanner").BooleanValue = False
        UserSetting.UserSettings("ViewWeeklyPlanner").Update()
    End Sub

    Private Sub Menu_Tools_EditUserCategories_Click()
        Dim dialog = New EditTagsWindow()
        With dialog
            .Owner = Me
        End With
        dialog.ShowDialog()
    End Sub

    Private Sub Menu_Tools_DisplayOptions_Click()
        ' The recipe is redrawn after the dialog closes, whatever the dialog returns, using a
        ' fresh lookup of the current selection.
        Dim dialog = New DisplayOptionsWindow(Me.MyRecipeDisplayPanel, Me._displayTicket)
        With dialog
            .Owner = Me
        End With
        dialog.ShowDialog()
        Dim selectedRecipe = Recipe.FindByRecipeID(MyRecipeSelector.SelectedRecipeID)
        MyRecipeDisplayPanel.ViewRecipe(selectedRecipe, Me._displayTicket, False)
    End Sub

    Private Sub Menu_Help_About_Click()
        Dim dialog = New AboutDialog()
        With dialog
            .Owner = Me
        End With
        dialog.ShowDialog()
    End Sub

#Region "Command Handlers"

    ''' <summary>
    ''' Gate for general commands: they are disabled only while the print grid is visible.
    ''' </summary>
    Private Sub Command_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecipePrintGrid.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Recipe commands also need at least one recipe in the library and a selected ID above 0;
    ''' DeleteRecipe and the toggles rely on this.
    ''' </summary>
    Private Sub RecipeCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecipePrintGrid.Visibility = Windows.Visibility.Collapsed AndAlso Recipe.RecipeIDs.Count > 0 AndAlso
            Me.MyRecipeSelector.SelectedRecipeID > 0
    End Sub

    ''' <summary>
    ''' Day commands also need the planner border to be visible.
    ''' </summary>
    Private Sub AddDayCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecipePrintGrid.Visibility = Windows.Visibility.Collapsed AndAlso Me.MyMealPlannerBorder.Visibility = Windows.Visibility.Visible AndAlso Recipe.RecipeIDs.Count > 0 AndAlso
            Me.MyRecipeSelector.SelectedRecipeID > 0
    End Sub

    Private Sub RemoveDayCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecipePrintGrid.Visibility = Windows.Visibility.Collapsed AndAlso Me.MyMealPlannerBorder.Visibility = Windows.Visibility.Visible AndAlso Recipe.RecipeIDs.Count > 0 AndAlso
            Me.MyRecipeSelector.SelectedRecipeID > 0
    End Sub

    ''' <summary>
    ''' The dialog's size is read from settings and written back whether or not the user saves;
    ''' after OK, the code uses dialog.Recipe and not newRecipe to get the ID it selects.
    ''' </summary>
    Private Sub AddRecipe()
        Dim newRecipe = New Recipe With {.Name = "New Recipe"}
        Dim dialog = New RecipeEditDialog(newRecipe) With {.Owner = Me,
            .Height = UserSetting.UserSettings("RecipeEditDialogHeight").DoubleValue,
            .Width = UserSetting.UserSettings("RecipeEditDialogWidth").DoubleValue}
        With dialog
            .Title = "New Recipe"
        End With
        If dialog.ShowDialog Then
            ' Selecting the ID raises the selector's change event, which also redraws the display,
            ' and then ViewRecipe is called here once more.
            Me.MyRecipeSelector.AddRecipeItem(dialog.Recipe.RecipeID)

            Me.MyRecipeSelector.SelectRecipeID(dialog.Recipe.RecipeID)
            MyRecipeDisplayPanel.ViewRecipe(dialog.Recipe, Me._displayTicket, False)
        End If
        UserSetting.UserSettings("RecipeEditDialogHeight").DoubleValue = dialog.Height
        UserSetting.UserSettings("RecipeEditDialogHeight").Update()
        UserSetting.UserSettings("RecipeEditDialogWidth").DoubleValue = dialog.Width
        UserSetting.UserSettings("RecipeEditDialogWidth").Update()
    End Sub

    ''' <summary>
    ''' On OK, the selector and planner are refreshed first, and then the recipe is looked up again
    ''' by ID so the display shows the edited record.
    ''' </summary>
    Private Sub EditRecipe()
        Dim dialog = New RecipeEditDialog(Recipe.FindByRecipeID(Me.MyRecipeSelector.SelectedRecipeID)) With {.Owner = Me,
                                                                                                            .Height = UserSetting.UserSettings("RecipeEditDialogHeight").DoubleValue,
                                                                                                            .Width = UserSetting.UserSettings("RecipeEditDialogWidth").DoubleValue}
        If dialog.ShowDialog Then
            Me.RecipeChanged(Me.MyRecipeSelector.SelectedRecipeID)
            MyRecipeDisplayPanel.ViewRecipe(Recipe.FindByRecipeID(MyRecipeSelector.SelectedRecipeID), Me._displayTicket, False)
        End If
        UserSetting.UserSettings("RecipeEditDialogHeight").DoubleValue = dialog.Height
        UserSetting.UserSettings("RecipeEditDialogHeight").Update()
        UserSetting.UserSettings("RecipeEditDialogWidth").DoubleValue = dialog.Width
        UserSetting.UserSettings("RecipeEditDialogWidth").Update()
    End Sub

    ''' <summary>
    ''' The lookup result is used without a Nothing check; RecipeCommand_CanExecute only ensures
    ''' that the selected ID is above 0.
    ''' </summary>
    Private Sub DeleteRecipe()
        Dim selectedRecipe = Recipe.FindByRecipeID(MyRecipeSelector.SelectedRecipeID)

        Dim dialog = New ConfirmationBox("Delete Recipe", "Are you sure you want to delete " & selectedRecipe.Name & "?", "Delete", True)
        dialog.Owner = Me
        If dialog.ShowDialog() Then
            ' The deletion order inside one transaction is: each photo, then the recipe's calendar
            ' entries, then the recipe itself. Unlike the import, this command is executed here
            ' before it is added for undo.
            Dim commands = New List(Of IRecipeEditCommand)

            For Each photo In RecipePhoto.FindAllByRecipeID(selectedRecipe.RecipeID)
                commands.Add(New Cookbook.DeleteRecipePhotoEditCommand(photo.RecipePhotoID))
            Next

            ' The calendar command receives the recipe's current calendar entries together with
            ' its ID.
            commands.Add(New Cookbook.DeleteCalendarRecipesEditCommand(selectedRecipe.RecipeID, CalendarRecipe.FindByRecipeID(selectedRecipe.RecipeID)))
            commands.Add(New DeleteRecipeEditCommand(selectedRecipe.RecipeID))
            Dim multiCommand = New QuabeLix.Database.MultiRecipeEditCommand(commands, "Delete " & selectedRecipe.Name)
            Dim transCommand = New QuabeLix.Database.TransactionalRecipeEditCommand(Library.Common.LibraryDatabase, multiCommand)
            Dim refreshCommand = New QuabeLix.Cookbook.RefreshRecipeEditCommand(transCommand)
            Dim refreshMealCommand = New QuabeLix.Cookbook.RefreshMealPlannerEditCommand(refreshCommand)

            refreshMealCommand.Execute()
            My.Application.GlobalUndoProvider.AddEditCommand(refreshMealCommand)
        End If
    End Sub

    ''' <summary>
    ''' The print panel gets the current ticket and the selected recipe before the grids are
    ''' swapped; while it is visible, the CanExecute handlers disable commands and closing the
    ''' window only returns to the main grid.
    ''' </summary>
    Private Sub PrintRecipe()
        Me.MyRecipePrintPanel.Reinitialize(_displayTicket)
        Me.MyRecipePrintPanel.LoadDocument(Recipe.FindByRecipeID(MyRecipeSelector.SelectedRecipeID))
        Me.RecipePrintGrid.Visibility = Windows.Visibility.Visible
        Me.MainGrid.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' While the display panel is loading, no edit is made; the panel's indicator is only reset to
    ''' the stored state from TrySoonIDs, so a click during loading is dropped.
    ''' </summary>
    Private Sub ToggleTrySoonRecipe()
        If Me.MyRecipeDisplayPanel.IsLoading = False Then
            Dim editCommand = New ToggleTrySoonRecipeEditCommand(MyRecipeSelector.SelectedRecipeID)
            Dim viewCommand = New RefreshAndViewRecipeEditCommand(editCommand)
            viewCommand.Execute()
            My.Application.GlobalUndoProvider.AddEditCommand(viewCommand)
        Else
            MyRecipeDisplayPanel.RefreshTrySoon(Recipe.TrySoonIDs.Contains(MyRecipeSelector.SelectedRecipeID))
        End If
    End Sub

    ''' <summary>
    ''' The same pattern as ToggleTrySoonRecipe, except that during loading the indicator is reset
    ''' from PreparedIDs.
    ''' </summary>
    Private Sub TogglePreparedRecipe()
        If Me.MyRecipeDisplayPanel.IsLoading = False Then
            Dim editCommand = New TogglePreparedRecipeEditCommand(MyRecipeSelector.SelectedRecipeID)
            Dim viewCommand = New RefreshAndViewRecipeEditCommand(editCommand)
            viewCommand.Execute()
            My.Application.GlobalUndoProvider.AddEditCommand(viewCommand)
        Else
            MyRecipeDisplayPanel.RefreshPrepared(Recipe.PreparedIDs.Contains(MyRecipeSelector.SelectedRecipeID))
        End If
    End Sub

    ''' <summary>
    ''' The same pattern, except that during loading the indicator is reset from FavoriteIDs.
    ''' </summary>
    Private Sub ToggleFavoriteRecipe()
        If Me.MyRecipeDisplayPanel.IsLoading = False Then
            Dim editCommand = New ToggleFavoriteRecipeEditCommand(MyRecipeSelector.SelectedRecipeID)
            Dim viewCommand = New RefreshAndViewRecipeEditCommand(editCommand)
            viewCommand.Execute()
            My.Application.GlobalUndoProvider.AddEditCommand(viewCommand)
        Else
            MyRecipeDisplayPanel.RefreshFavorite(Recipe.FavoriteIDs.Contains(MyRecipeSelector.SelectedRecipeID))
        End If
    End Sub

    ''' <summary>
    ''' The day handlers only pass the call on; the planner panel decides what adding or removing
    ''' the selected recipe for that day means.
    ''' </summary>
    Private Sub AddDay1()
        MyMealPlannerPanel.AddDay1()
    End Sub

    Private Sub AddDay2()
        MyMealPlannerPanel.AddDay2()
    End Sub

    Private Sub AddDay3()
        MyMealPlannerPanel.AddDay3()
    End Sub

    Private Sub AddDay4()
        MyMealPlannerPanel.AddDay4()
    End Sub

    Private Sub AddDay5()
        MyMealPlannerPanel.AddDay5()
    End Sub

    Private Sub AddDay6()
        MyMealPlannerPanel.AddDay6()
    End Sub

    Private Sub AddDay7()
        MyMealPlannerPanel.AddDay7()
    End Sub

    Private Sub RemoveDay1()
        MyMealPlannerPanel.RemoveDay1()
    End Sub

    Private Sub RemoveDay2()
        MyMealPlannerPanel.RemoveDay2()
    End Sub

    Private Sub RemoveDay3()
        MyMealPlannerPanel.RemoveDay3()
    End Sub

    Private Sub RemoveDay4()
        MyMealPlannerPanel.RemoveDay4()
    End Sub

    Private Sub RemoveDay5()
        MyMealPlannerPanel.RemoveDay5()
    End Sub

    Private Sub RemoveDay6()
        MyMealPlannerPanel.RemoveDay6()
    End Sub

    Private Sub RemoveDay7()
        MyMealPlannerPanel.RemoveDay7()
    End Sub

    ''' <summary>
    ''' Switches between page and scroll view inside the display panel; the menu items call the same
    ''' panel methods.
    ''' </summary>
    Private Sub ToggleRecipeView()
        Me.MyRecipeDisplayPanel.ToggleRecipeView()
    End Sub

    ''' <summary>
    ''' Changing IsChecked raises the Checked or Unchecked handler above, which shows or hides the
    ''' planner and saves the choice.
    ''' </summary>
    Private Sub ToggleMealPlanner()
        Me.Menu_View_MealPlanner.IsChecked = Not Me.Menu_View_MealPlanner.IsChecked
    End Sub

#End Region

End Class
