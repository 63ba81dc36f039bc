' Deletes a set of calendar recipe entries as one undoable edit, and Unexecute undeletes the same
' IDs one by one.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities

Public Class DeleteCalendarRecipesEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    ''' <summary>
    ''' The sequence is kept as passed, not copied, and is enumerated again on every Execute and
    ''' Unexecute. It must yield the same IDs each time for the undo to match the delete.
    ''' </summary>
    Private _calendarRecipeIDs As IEnumerable(Of Integer)

    Public Sub New(ByVal recipeID As Integer, ByVal calendarRecipeIDs As IEnumerable(Of Integer))
        Me.Description = "Delete Calendar Recipes"
        Me.RecipeID = recipeID
        _calendarRecipeIDs = calendarRecipeIDs
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        For Each calendarRecipeID In _calendarRecipeIDs
            CalendarRecipe.Delete(calendarRecipeID)
        Next
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        For Each calendarRecipeID In _calendarRecipeIDs
            CalendarRecipe.Undelete(calendarRecipeID)
        Next
    End Sub

End Class
