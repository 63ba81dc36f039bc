' Adds a recipe photo as an undoable edit. Execute inserts a photo that has no ID yet, later
' Executes undelete it by its ID, and Unexecute deletes it.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class AddRecipePhotoEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    ''' <summary>
    ''' RecipeID reads and writes the photo's own field, so a parent command that sets RecipeID
    ''' before Execute changes which recipe the photo is inserted under.
    ''' </summary>
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
        Get
            Return _recipePhoto.RecipeID
        End Get
        Set(ByVal value As Integer)
            _recipePhoto.RecipeID = value
        End Set
    End Property
    Private _recipePhoto As RecipePhoto

    Public Sub New(ByVal recipePhoto As RecipePhoto)
        Me.Description = "Add Recipe Photo"
        _recipePhoto = recipePhoto
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        If _recipePhoto.RecipePhotoID = 0 Then
            _recipePhoto.Insert()
        Else
            RecipePhoto.Undelete(_recipePhoto.RecipePhotoID)
        End If
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        RecipePhoto.Delete(_recipePhoto.RecipePhotoID)
    End Sub

End Class
