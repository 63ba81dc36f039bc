Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

''' --------------------------------------------------------------------------------
''' <summary> Edit command to execute a recipe save for the recipe edit dialog but
''' with a refresh of the recipe selector and display panels on the main window. </summary>
''' --------------------------------------------------------------------------------
Public Class RefreshRecipeEditCommand
    Implements IRecipeEditCommand

    Private _editCommand As IRecipeEditCommand
    Property RecipeID As Integer Implements IRecipeEditCommand.RecipeID

    Public Sub New(editCommand As IRecipeEditCommand)
        _editCommand = editCommand
        Me.Description = editCommand.Description
    End Sub

    Property Description As String Implements IEditCommand.Description

    Public Sub Execute() Implements IEditCommand.Execute
        _editCommand.Execute()
        ' RecipeID is copied after the inner command runs, so Refresh uses the ID it holds
        ' afterward.
        RecipeID = _editCommand.RecipeID
        Refresh()
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        _editCommand.Unexecute()
        RecipeID = _editCommand.RecipeID
        Refresh()
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary> Refresh items necessitated by a recipe change; recipe selector, 
    ''' recipe tags control and recipe display panels. </summary>
    ''' ----------------------------------------------------------------------------
    Private Sub Refresh()
        Dim window = CType(My.Application.MainWindow, MainWindow)
        ' Refiltering runs before SelectedRecipeID is read, so the check below sees the selection
        ' after the list is rebuilt.
        window.MyRecipeSelector.ResetAndRefilter()
        ' The display is redrawn only when the edited recipe is the selected one. For any other
        ' recipe, refiltering the selector is enough.
        If Me.RecipeID = window.MyRecipeSelector.SelectedRecipeID Then _
                window.MyRecipeDisplayPanel.ViewRecipe(Recipe.FindByRecipeID(RecipeID), window.DisplayTicket, False)
    End Sub

End Class
