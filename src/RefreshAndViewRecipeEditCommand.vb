' Wraps another recipe command and reuses its description. After the wrapped command runs or is
' undone, the main window refilters its recipe list, selects the affected recipe and shows it.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

''' <summary>
''' Represents a command that view a recipe.
''' </summary>
Public Class RefreshAndViewRecipeEditCommand
    Implements IRecipeEditCommand

    Private _editCommand As IRecipeEditCommand
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Public Property Description As String _
                    Implements IEditCommand.Description

    Public Sub New(ByVal editCommand As IRecipeEditCommand)
        _editCommand = editCommand
        _Description = editCommand.Description
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        _editCommand.Execute()
        ' The wrapped command's ID is copied after it runs, because a recipe being added only gets
        ' its ID during Execute.
        Me.RecipeID = _editCommand.RecipeID
        Me.Refresh()
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        _editCommand.Unexecute()
        Me.RecipeID = _editCommand.RecipeID
        Me.Refresh()
    End Sub

    Private Sub Refresh()
        Dim appWindow As MainWindow = DirectCast(My.Application.MainWindow, MainWindow)
        ' The list is reset and refiltered before the selection is made, so the selection applies
        ' to the refreshed list and the display panel shows that same recipe.
        appWindow.MyRecipeSelector.ResetAndRefilter()
        appWindow.MyRecipeSelector.SelectRecipeID(Me.RecipeID)
        appWindow.MyRecipeDisplayPanel.ViewRecipe(Recipe.FindByRecipeID(Me.RecipeID), appWindow.DisplayTicket, False)
    End Sub

End Class
