Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

''' <summary>
''' Works on the photo ID alone; Unexecute restores the same row that Execute removed.
''' </summary>
Public Class DeleteRecipePhotoEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    ''' <summary>
    ''' Set once in the constructor and never changed, so Execute and Unexecute always act on the
    ''' same photo ID.
    ''' </summary>
    Private _recipePhotoID As Integer

    Public Sub New(ByVal recipePhotoID As Integer)
        ' The label is fixed text without the ID, so commands for different photos share one
        ' description.
        Me.Description = "Delete Recipe Photo"
        _recipePhotoID = recipePhotoID
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        ' Only the ID is passed and no photo data is kept here, so undoing relies on
        ' RecipePhoto.Undelete.
        RecipePhoto.Delete(_recipePhotoID)
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        RecipePhoto.Undelete(_recipePhotoID)
    End Sub

End Class
