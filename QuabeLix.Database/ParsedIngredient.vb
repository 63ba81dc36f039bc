''' <summary>
''' The parts of one ingredient line; every text is "" when the line lacks that part.
''' </summary>
Public Class ParsedIngredient

    ''' <summary>
    ''' The quantity as written: "2", "1 1/2", "0.5", "2-3".
    ''' </summary>
    Public Property QuantityText As String = ""

    ''' <summary>
    ''' The Quantity unit number, 0 when the line names no unit.
    ''' </summary>
    Public Property Unit As Integer

    ''' <summary>
    ''' The unit as written: "tsp", "Tbsp.", "cloves".
    ''' </summary>
    Public Property UnitText As String = ""

    ''' <summary>
    ''' The rest of the line after the quantity and the unit.
    ''' </summary>
    Public Property Text As String = ""

    ''' <summary>
    ''' The lexicon name (singular where the lexicon has a plural) of the ingredient found in
    ''' Text.
    ''' </summary>
    Public Property IngredientName As String = ""

End Class
