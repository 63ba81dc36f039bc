Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities
Imports System.IO

''' <summary>
''' Swaps the recipe's thumbnail with a file parked in Thumbnails\Temp.
''' </summary>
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
       Dim fileTargetFilename As String = Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", Me.RecipeID & ".jpg")
       Dim fileExistingFilename As String = Nothing

        If File.Exists(fileTargetFilename) Then
            ' A fresh GUID name keeps the displaced thumbnail from overwriting anything already
            ' parked in Temp.
            fileExistingFilename = String.Concat(Guid.NewGuid.ToString, ".jpg")
            File.Move(fileTargetFilename, Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", "Temp", fileExistingFilename))
        End If
        ' Nothing means no replacement, so the recipe is left without a thumbnail.
        If Me.Filename IsNot Nothing Then
            Dim fileTargetFilename2 As String = Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", "Temp", Me.Filename)
            If File.Exists(fileTargetFilename2) Then
                File.Move(fileTargetFilename2, fileTargetFilename)
            End If
        End If
        ' Example: Filename "a.jpg" moves into 42.jpg, the old 42.jpg goes to Temp\<guid>.jpg, and
        ' Filename becomes that name for undo. Nothing if there was no thumbnail.
        Me.Filename = fileExistingFilename
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
       Execute()
    End Sub

End Class
