' Flips a recipe's try-soon flag as an undoable edit. Execute inverts the stored membership each
' time, which makes Unexecute just a second Execute.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class ToggleTrySoonRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID

    Public Sub New(ByVal recipeID As Integer)
        ' The description is chosen once from the membership at construction. Execute does not use
        ' the description and checks membership anew on every call.
        If Recipe.TrySoonIDs.Contains(recipeID) Then
            Me.Description = "Remove Recipe from Try Soon List"
        Else
            Me.Description = "Add Recipe to Try Soon List"
        End If
        Me.RecipeID = recipeID
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        Recipe.UpdateTrySoon(Me.RecipeID, Not Recipe.TrySoonIDs.Contains(Me.RecipeID))
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        Execute()
    End Sub

End Class
