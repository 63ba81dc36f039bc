' Merges tags into target tags and deletes tags, as one undoable edit. The constructor records,
' for each recipe, the target tag IDs to add (NewRecipeTags) and the deleted tag IDs it carries
' (RemovedRecipeTags). It also records the ID and name of each tag to delete. Execute rewrites the
' recipes' tags and then deletes those tags. Unexecute first re-inserts the tags under their old
' IDs and names, then reverses the recipe changes.
Imports System.Collections.Generic
Imports QuabeLix.Database.Library

Public Class MergeAndDeleteTagsEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private NewRecipeTags As New Dictionary(Of Integer, HashSet(Of Integer))
    Private RemovedRecipeTags As New Dictionary(Of Integer, HashSet(Of Integer))
    Private DeletedTagIDs As New List(Of Integer)
    Private DeletedNames As New List(Of String)

    Public Sub New(items As IEnumerable(Of EditTagItem), tagsToDelete As HashSet(Of Integer))
        Me.Description = "Merge and Delete User Categories"

        Dim tagsToMerge = New List(Of EditTagItem)
        For Each tagItem In items
            If tagItem.MergeTagIDs.Count > 0 Then tagsToMerge.Add(tagItem)
        Next

        For Each recipeID In Recipe.RecipeIDs
            Dim newTags As New HashSet(Of Integer)
            Dim removedTags As New HashSet(Of Integer)
            Dim tags = Recipe.RecipeTags(recipeID)
            For Each tagItem In tagsToMerge
                ' A recipe gains the item's TagID if it carries any of that item's MergeTagIDs.
                ' For example, with MergeTagIDs {3,4} and TagID 9, a recipe tagged {4} gains tag
                ' 9.
                If tags.Overlaps(tagItem.MergeTagIDs) Then newTags.Add(tagItem.TagID)
            Next
            For Each tagID In tagsToDelete
                If tags.Contains(tagID) Then removedTags.Add(tagID)
            Next

            'Remove existing categories.
            newTags.ExceptWith(tags)
            If newTags.Count > 0 Then Me.NewRecipeTags.Add(recipeID, newTags)
            If removedTags.Count > 0 Then Me.RemovedRecipeTags.Add(recipeID, removedTags)

        Next

        ' The names are captured here, before Execute deletes the tags, so that Unexecute can
        ' recreate each tag with its original name.
        For i = 0 To tagsToDelete.Count - 1
            Dim tagID = tagsToDelete(i)
            DeletedTagIDs.Add(tagID)
            DeletedNames.Add(Tag.Tags(tagID).Name)
        Next
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        For Each recipeID In Recipe.RecipeIDs
            If Me.NewRecipeTags.ContainsKey(recipeID) OrElse
                    RemovedRecipeTags.ContainsKey(recipeID) Then
                Dim tagIDs As New HashSet(Of Integer)
                tagIDs.UnionWith(Recipe.RecipeTags(recipeID))
                If NewRecipeTags.ContainsKey(recipeID) Then tagIDs.UnionWith(NewRecipeTags(recipeID))
                If RemovedRecipeTags.ContainsKey(recipeID) Then tagIDs.ExceptWith(RemovedRecipeTags(recipeID))
                ' The recipe's new tag set is its current tags, plus the merged targets, minus the
                ' deleted tags.
                Recipe.UpdateTagIDs(recipeID, tagIDs)
            End If
        Next

        ' The tags are deleted only after every recipe has been rewritten without them.
        For Each tagID In DeletedTagIDs
            Tag.Tags(tagID).Delete()
        Next
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        ' The deleted tags are restored under their old IDs before any recipe is given those IDs
        ' back.
        For i = 0 To DeletedTagIDs.Count - 1
            Dim restoredTag = New Tag(DeletedTagIDs(i), DeletedNames(i))
            restoredTag.Insert()
        Next

        For Each recipeID In Recipe.RecipeIDs
            If Me.NewRecipeTags.ContainsKey(recipeID) OrElse
                    RemovedRecipeTags.ContainsKey(recipeID) Then
                Dim tagIDs As New HashSet(Of Integer)
                tagIDs.UnionWith(Recipe.RecipeTags(recipeID))
                ' Here the two steps run in reverse: the added targets are removed and the deleted
                ' tags are put back.
                If NewRecipeTags.ContainsKey(recipeID) Then tagIDs.ExceptWith(NewRecipeTags(recipeID))
                If RemovedRecipeTags.ContainsKey(recipeID) Then tagIDs.UnionWith(RemovedRecipeTags(recipeID))
                Recipe.UpdateTagIDs(recipeID, tagIDs)
            End If
        Next
    End Sub

End Class
