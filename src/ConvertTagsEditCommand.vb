' Adds a category to each recipe whose tags overlap the tag IDs mapped to that category, as an
' undoable edit. The constructor works out each recipe's additions once and stores them in
' NewRecipeCategories. Execute merges those additions into each recipe's current categories, and
' Unexecute subtracts them again.
Imports System.Collections.Generic
Imports QuabeLix.Database.Library

Public Class ConvertTagsEditCommand
    Implements IEditCommand

    Public Property Description As String Implements IEditCommand.Description
    Private NewRecipeCategories As New Dictionary(Of Integer, HashSet(Of Integer))

    Public Sub New(categoryTags As Dictionary(Of Integer, HashSet(Of Integer)))
        Me.Description = "Convert User Categories"

        For Each recipeID In Recipe.RecipeIDs
            Dim categories As New HashSet(Of Integer)
            Dim tags = Recipe.RecipeTags(recipeID)
            For Each kvp In categoryTags
                Dim categoryID = kvp.Key
                Dim mappedTagIDs = kvp.Value
                ' For example, with categoryTags {5: {1,2}}, a recipe tagged {2,7} gains category
                ' 5, because it overlaps on tag 2.
                If tags.Overlaps(mappedTagIDs) Then categories.Add(categoryID)
            Next
            'Remove existing categories.
            categories.ExceptWith(Recipe.RecipeCategories(recipeID))
            ' Categories the recipe already had are excluded above, so Unexecute removes only what
            ' this command added. Recipes with nothing to add are skipped.
            If categories.Count > 0 Then NewRecipeCategories.Add(recipeID, categories)
        Next
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        For Each kvp In Me.NewRecipeCategories
            Dim recipeID = kvp.Key
            Dim newCategories = kvp.Value
            Dim categories As New HashSet(Of Integer)
            categories.UnionWith(Recipe.RecipeCategories(recipeID))
            categories.UnionWith(newCategories)
            Recipe.UpdateCategoryIDs(recipeID, categories)
        Next
    End Sub

    Public Sub Unexecute() Implements IEditCommand.Unexecute
        For Each kvp In Me.NewRecipeCategories
            Dim recipeID = kvp.Key
            Dim newCategoryIDs = kvp.Value
            Dim categoryIDs As New HashSet(Of Integer)
            categoryIDs.UnionWith(Recipe.RecipeCategories(recipeID))
            ' The current categories are read afresh rather than taken from a stored snapshot, so
            ' only this command's additions are taken away.
            categoryIDs.ExceptWith(newCategoryIDs)
            Recipe.UpdateCategoryIDs(recipeID, categoryIDs)
        Next
    End Sub

End Class
