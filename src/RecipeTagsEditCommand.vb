' Replaces a recipe's tag set as an undoable swap between the stored tags and the held ones.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class RecipeTagsEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private TagIDs As New HashSet(Of Integer)

    Public Sub New(ByVal recipeID As Integer, ByVal tagIDs As HashSet(Of Integer))
        Me.Description = "Edit Recipe User Categories"
        Me.RecipeID = recipeID
        ' The tags are copied into the command's own set, so the caller can change its set freely
        ' afterwards.
        Me.TagIDs.UnionWith(tagIDs)
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        ' The stored tags are snapshotted before writing and then held. This lets Unexecute, which
        ' just calls Execute, restore them, and a further call reapplies the edit.
        Dim temp As New HashSet(Of Integer)
        temp.UnionWith(Recipe.RecipeTags(Me.RecipeID))
        Recipe.UpdateTagIDs(Me.RecipeID, Me.TagIDs)
        Me.TagIDs = temp
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Execute()
    End Sub

End Class
