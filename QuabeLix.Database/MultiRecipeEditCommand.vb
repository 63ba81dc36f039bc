''' <summary>
''' Runs recipe commands in order and undoes them in reverse order. RecipeID is the last non-zero
''' RecipeID among the commands, since some (a photo delete) carry none.
''' </summary>
Public Class MultiRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _editCommands As List(Of IRecipeEditCommand)

    Public Sub New(ByVal editCommands As IEnumerable(Of IRecipeEditCommand), ByVal description As String)
        Me.Description = description
        _editCommands = New List(Of IRecipeEditCommand)(editCommands)
        UpdateRecipeID()
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        For Each editCommand In _editCommands
            editCommand.Execute()
        Next
        UpdateRecipeID()
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        For i = _editCommands.Count - 1 To 0 Step -1
            _editCommands(i).Unexecute()
        Next
        UpdateRecipeID()
    End Sub

    Private Sub UpdateRecipeID()
        For Each editCommand In _editCommands
            If editCommand.RecipeID <> 0 Then Me.RecipeID = editCommand.RecipeID
        Next
    End Sub

End Class
