''' <summary>
''' Lets a plain command stand where a recipe command is expected. RecipeID is whatever the caller
''' assigns; the wrapped command never sets it.
''' </summary>
Public Class WrapperRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _editCommand As IEditCommand

    Public Sub New(ByVal editCommand As IEditCommand)
        Me.Description = editCommand.Description
        _editCommand = editCommand
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        _editCommand.Execute()
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        _editCommand.Unexecute()
    End Sub

End Class
