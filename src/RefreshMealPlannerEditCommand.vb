' Wraps any edit command so that the main window's meal planner panel is refreshed after each
' Execute and Unexecute.
Imports QuabeLix.Utilities

''' <summary>
''' Represents a command that refreshes the meal planner.
''' </summary>
Public Class RefreshMealPlannerEditCommand
    Implements IEditCommand

    Private _editCommand As IEditCommand
    Public Property Description As String _
                    Implements IEditCommand.Description

    Public Sub New(ByVal editCommand As IEditCommand)
        _editCommand = editCommand
        ' The description is copied once into the backing field, so later changes to the wrapped
        ' command's description are not reflected here.
        _Description = editCommand.Description
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        _editCommand.Execute()
        Me.Refresh()
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        _editCommand.Unexecute()
        Me.Refresh()
    End Sub

    Private Sub Refresh()
        DirectCast(My.Application.MainWindow, MainWindow).MyMealPlannerPanel.Refresh()
    End Sub

End Class
