' Replaces a recipe's thumbnail file as an undoable edit by swapping files between the Thumbnails
' folder and its Temp subfolder.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities
Imports System.IO

Public Class EditRecipeThumbnailEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Public Property Filename As String

    Public Sub New(ByVal recipeID As Integer, ByVal filename As String)
        Me.Description = "Edit Recipe Thumbnail"
        Me.RecipeID = recipeID
        Me.Filename = filename
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        Dim thumbnailPath As String = Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", Me.RecipeID & ".jpg")
        Dim parkedFilename As String = Nothing

        If File.Exists(thumbnailPath) Then
            ' The current thumbnail is parked in Temp under a fresh GUID name so it cannot collide
            ' with other parked files.
            parkedFilename = String.Concat(Guid.NewGuid.ToString, ".jpg")
            File.Move(thumbnailPath, Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", "Temp", parkedFilename))
        End If
        ' If Filename is Nothing or its file is missing, the recipe is left with no thumbnail once
        ' the old one is parked.
        If Me.Filename IsNot Nothing Then
            Dim replacementPath As String = Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", "Temp", Me.Filename)
            If File.Exists(replacementPath) Then
                File.Move(replacementPath, thumbnailPath)
            End If
        End If
        ' Holding the parked name makes the next Execute, which Unexecute calls, bring the old
        ' file back. If there was no old file, the name is Nothing and the undo only parks the
        ' replacement.
        Me.Filename = parkedFilename
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
       Execute()
    End Sub

End Class
