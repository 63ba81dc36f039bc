Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

''' --------------------------------------------------------------------------------
''' <summary> Edit command to refresh the recipe selector and update the selected 
''' recipe; used for add and delete recipe operations. </summary>
''' --------------------------------------------------------------------------------
Public Class RefreshRecipeSelectorAndSelectedRecipeEditCommand
    Implements IEditCommand

    ''' <summary>
    ''' Wraps any edit command. The wrapped command exposes no RecipeID, so Refresh always shows
    ''' whichever recipe the selector has selected.
    ''' </summary>
    Private _editCommand As IEditCommand
    Public Property Description As String Implements IEditCommand.Description

    Public Sub New(editCommand As IEditCommand)
        _editCommand = editCommand
        Me.Description = editCommand.Description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        _editCommand.Execute()
        ' The refresh follows the inner command in both directions, so the selector reflects added
        ' or deleted recipes after undo too.
        Refresh()
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        _editCommand.Unexecute()
        Refresh()
    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary> Refresh the recipe selector and the recipe display panels to reflect 
    ''' changes including recipe name, pubic and quick recipes, or a deletion operation. </summary>
    ''' --------------------------------------------------------------------------------
    Private Sub Refresh()
        Dim window = CType(My.Application.MainWindow, MainWindow)
        window.MyRecipeSelector.ResetAndRefilter()
        ' Only a positive selected ID is looked up and displayed. Otherwise the display panel is
        ' left untouched.
        If window.MyRecipeSelector.SelectedRecipeID > 0 Then _
                window.MyRecipeDisplayPanel.ViewRecipe(Recipe.FindByRecipeID(window.MyRecipeSelector.SelectedRecipeID), window.DisplayTicket, False)
    End Sub

End Class
