' Saves an edited recipe as an undoable edit that swaps the held copy with the stored one.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class EditRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _recipe As Recipe

    Public Sub New(ByVal recipe As Recipe)
        Me.Description = "Edit Recipe"
        _recipe = recipe.Clone
        Me.RecipeID = _recipe.RecipeID
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        ' The stored recipe is read before Update so its old values survive. Holding it afterwards
        ' makes the next Execute, which is what Unexecute calls, write those values back, and a
        ' further call reapplies the edit.
        Dim storedRecipe As Recipe = Recipe.FindByRecipeID(_recipe.RecipeID)
        _recipe.Update()
        _recipe = storedRecipe
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Execute()
    End Sub

End Class
