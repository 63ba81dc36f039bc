' Changes one photo's sort order as an undoable swap between the stored value and the held one.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class EditRecipePhotoSortOrderEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _recipePhotoID As Integer
    Private _sortOrder As Integer

    Public Sub New(ByVal recipePhotoID As Integer, ByVal sortOrder As Integer)
        Me.Description = "Edit Recipe Photo Sort Order"
        _recipePhotoID = recipePhotoID
        _sortOrder = sortOrder
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        Dim photo As RecipePhoto = RecipePhoto.FindByRecipePhotoID(_recipePhotoID)
        ' The old value is read before writing. With a stored order of 3 and a held 5, Execute
        ' writes 5 and holds 3, so Unexecute writes 3 back and holds 5 again.
        Dim temp As Integer = photo.SortOrder
        photo.SortOrder = _sortOrder
        photo.Update()
        _sortOrder = temp
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Execute()
    End Sub

End Class
