' Adds each changed recipe to the TagRecipes entry of every tag it carries, but only for tags that
' already have an entry. Unexecute does the same work as Execute, so redo and undo both bring that
' lookup into line with the listed recipes.
Imports QuabeLix.Database.Library
Imports System.Collections.Generic

Public Class RefreshRecipeTagsEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private ChangedRecipeIDs As New List(Of Integer)

    Public Sub New(recipeIDs As IEnumerable(Of Integer))
        Me.Description = "Refresh Recipe Tags"

        Me.ChangedRecipeIDs.AddRange(recipeIDs)
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        For Each recipeID In Me.ChangedRecipeIDs
            For Each tagID In Recipe.RecipeTags(recipeID)
                If Recipe.TagRecipes.ContainsKey(tagID) Then
                    Recipe.TagRecipes(tagID).Add(recipeID)
                End If
            Next
        Next
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        Execute()
    End Sub
End Class
