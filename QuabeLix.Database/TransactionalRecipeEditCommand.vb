''' <summary>
''' Runs a recipe command inside one database transaction and passes its RecipeID outward after
''' each Execute and Unexecute.
''' </summary>
Public Class TransactionalRecipeEditCommand
    Implements IRecipeEditCommand

    Public Property Description As String _
                    Implements IEditCommand.Description
    ''' <summary>
    ''' RecipeID is read from the wrapped command at construction and again after each Execute and
    ''' Unexecute, so callers see the value the wrapped command held after its last run.
    ''' </summary>
    Public Property RecipeID As Integer _
                    Implements IRecipeEditCommand.RecipeID
    Private _database As SqliteDatabase
    Private _editCommand As IRecipeEditCommand

    Public Sub New(ByVal database As SqliteDatabase, ByVal editCommand As IRecipeEditCommand)
        ' With no description given, the wrapped command's own description is used.
        Me.New(database, editCommand, editCommand.Description)
    End Sub

    Public Sub New(ByVal database As SqliteDatabase, ByVal editCommand As IRecipeEditCommand, ByVal description As String)
        Me.Description = description
        Me.RecipeID = editCommand.RecipeID
        _database = database
        _editCommand = editCommand
    End Sub

    Public Sub Execute() _
               Implements IEditCommand.Execute
        InTransaction(_database, AddressOf _editCommand.Execute)
        ' This copy runs only after InTransaction returns; if it throws, RecipeID keeps its
        ' earlier value.
        Me.RecipeID = _editCommand.RecipeID
    End Sub

    Public Sub Unexecute() _
               Implements IEditCommand.Unexecute
        InTransaction(_database, AddressOf _editCommand.Unexecute)
        Me.RecipeID = _editCommand.RecipeID
    End Sub

End Class
