' Adds a recipe as an undoable edit. The first Execute inserts the held recipe and records the
' RecipeID it then has, later Executes undelete that ID, and Unexecute deletes it.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class AddRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _recipe As Recipe

    Public Sub New(ByVal recipe As Recipe)
        Me.Description = "Add Recipe"
        _recipe = recipe.Clone
        Me.RecipeID = recipe.RecipeID
    End Sub

    Public Sub New(ByVal recipeID As Integer)
        Me.Description = "Add Recipe"
        Me.RecipeID = recipeID
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        ' A RecipeID of 0 means the recipe is not stored yet. After the insert the ID is nonzero,
        ' so a redo after Unexecute takes the Undelete branch instead of inserting again.
        If Me.RecipeID = 0 Then
            _recipe.Insert()
            Me.RecipeID = _recipe.RecipeID
            _recipe = Nothing
        Else
            Recipe.Undelete(Me.RecipeID)
        End If
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Recipe.Delete(Me.RecipeID)
    End Sub

End Class
