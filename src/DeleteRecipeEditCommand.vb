' Deletes one recipe by ID as an undoable edit, and Unexecute undeletes that same ID. Both calls
' work only from the stored RecipeID and hold no recipe data.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class DeleteRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID

    Public Sub New(ByVal recipeID As Integer)
        Me.Description = "Delete Recipe"
        Me.RecipeID = recipeID
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        Recipe.Delete(Me.RecipeID)
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Recipe.Undelete(Me.RecipeID)
    End Sub

End Class
