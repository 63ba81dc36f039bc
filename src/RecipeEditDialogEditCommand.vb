' Combines saving a recipe dialog, as an add or an edit, with the commands for the recipe's
' related data into one undoable edit. The description is "Add " or "Edit " followed by the recipe
' name.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class RecipeEditDialogEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _editCommand As IRecipeEditCommand
    Private _associatedCommands As IEnumerable(Of IRecipeEditCommand)


    Public Sub New(ByVal recipe As Recipe, ByVal associatedCommands As IEnumerable(Of IRecipeEditCommand))
        Me.Description = String.Concat(If(recipe.RecipeID = 0, "Add ", "Edit "), recipe.Name)
        Me.RecipeID = recipe.RecipeID
        If Me.RecipeID = 0 Then
            _editCommand = New AddRecipeEditCommand(recipe)
        Else
            _editCommand = New EditRecipeEditCommand(recipe)
        End If
        _associatedCommands = associatedCommands
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        ' The recipe command runs first so that a new recipe has its ID before the associated
        ' commands need it. That ID is written into each associated command, and they then run in
        ' list order.
        _editCommand.Execute()
        Me.RecipeID = _editCommand.RecipeID
        For i As Integer = 0 To _associatedCommands.Count - 1
            _associatedCommands(i).RecipeID = _editCommand.RecipeID
            _associatedCommands(i).Execute()
        Next
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        ' Undo runs in reverse: the associated commands go from last to first, and the recipe
        ' command goes last. Each step is therefore undone before the steps it followed.
        For i As Integer = _associatedCommands.Count - 1 To 0 Step -1
            _associatedCommands(i).Unexecute()
        Next
        _editCommand.Unexecute()
    End Sub

End Class
