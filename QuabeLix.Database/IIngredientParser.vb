''' <summary>
''' Reads ingredient lines and finds ingredient names in text, for the recipe display.
''' </summary>
Public Interface IIngredientParser

    ''' <summary>
    ''' Splits an ingredient line into quantity, unit and the rest, and finds the lexicon
    ''' ingredient name in the rest.
    ''' </summary>
    Function ParseLine(ByVal line As String) As ParsedIngredient

    ''' <summary>
    ''' Start index and length of the first occurrence in text of each ingredient name, in
    ''' either its singular or its plural form, sorted by start and not overlapping.
    ''' </summary>
    Function FindFirstOccurrences(ByVal text As String, ByVal ingredientNames As IEnumerable(Of String)) As List(Of Pair(Of Integer, Integer))

End Interface
