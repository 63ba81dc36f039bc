' Replaces a recipe's category set as an undoable swap between the stored set and the held one.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class RecipeCategoriesEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private CategoryIDs As New HashSet(Of Integer)

    Public Sub New(ByVal recipeID As Integer, ByVal categoryIDs As HashSet(Of Integer))
        Me.Description = "Edit Recipe Categories"
        Me.RecipeID = recipeID
        ' The IDs are copied into the command's own set, so later changes to the caller's set do
        ' not affect it.
        Me.CategoryIDs.UnionWith(categoryIDs)
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        ' The stored IDs are snapshotted before the update and then held. Each Execute, including
        ' the one Unexecute makes, therefore writes back the set that the previous call replaced.
        Dim temp As New HashSet(Of Integer)
        temp.UnionWith(Recipe.RecipeCategories(Me.RecipeID))
        Recipe.UpdateCategoryIDs(Me.RecipeID, Me.CategoryIDs)
        Me.CategoryIDs = temp
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Execute()
    End Sub

End Class
