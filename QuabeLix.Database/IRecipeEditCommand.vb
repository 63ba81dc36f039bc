''' <summary>
''' An edit command that concerns one recipe. For an add, the ID is known only after the first
''' Execute; wrappers pass it outward after each Execute and Unexecute.
''' </summary>
Public Interface IRecipeEditCommand
    Inherits IEditCommand

    Property RecipeID As Integer

End Interface
