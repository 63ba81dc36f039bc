''' <summary>
''' The built-in units of ingredient quantities, numbered 1 to 56: their names and the words and
''' abbreviations (including the Meal-Master unit codes) that name them.
''' </summary>
Public NotInheritable Class Quantity

    ''' <summary>
    ''' Singular and plural name of each unit; unit n is at index n - 1. The singular names are
    ''' also the keys of the "UnitDisplay" user settings, so they must not change.
    ''' </summary>
    Private Shared ReadOnly UnitNames As String(,) = {
        {"teaspoon", "teaspoons"}, {"tablespoon", "tablespoons"}, {"cup", "cups"},
        {"pint", "pints"}, {"quart", "quarts"}, {"gallon", "gallons"},
        {"fluid ounce", "fluid ounces"}, {"ounce", "ounces"}, {"pound", "pounds"},
        {"gram", "grams"}, {"kilogram", "kilograms"}, {"milligram", "milligrams"},
        {"liter", "liters"}, {"milliliter", "milliliters"}, {"deciliter", "deciliters"},
        {"centiliter", "centiliters"}, {"pinch", "pinches"}, {"dash", "dashes"},
        {"drop", "drops"}, {"can", "cans"}, {"package", "packages"},
        {"clove", "cloves"}, {"slice", "slices"}, {"stick", "sticks"},
        {"bunch", "bunches"}, {"head", "heads"}, {"piece", "pieces"},
        {"each", "each"}, {"small", "small"}, {"medium", "medium"},
        {"large", "large"}, {"carton", "cartons"}, {"jar", "jars"},
        {"bottle", "bottles"}, {"box", "boxes"}, {"bag", "bags"},
        {"envelope", "envelopes"}, {"container", "containers"}, {"packet", "packets"},
        {"sprig", "sprigs"}, {"leaf", "leaves"}, {"stalk", "stalks"},
        {"ear", "ears"}, {"loaf", "loaves"}, {"sheet", "sheets"},
        {"strip", "strips"}, {"cube", "cubes"}, {"handful", "handfuls"},
        {"scoop", "scoops"}, {"inch", "inches"}, {"dozen", "dozens"},
        {"square", "squares"}, {"fillet", "fillets"}, {"link", "links"},
        {"jigger", "jiggers"}, {"per serving", "per serving"}}

    ''' <summary>
    ''' Other spellings and abbreviations, written without periods (FindUnit drops them). "t" and
    ''' "T" are not here: FindUnit tells them apart by case.
    ''' </summary>
    Private Shared ReadOnly UnitAbbreviations As String(,) = {
        {"tsp", "1"}, {"tsps", "1"}, {"ts", "1"}, {"tspn", "1"}, {"teasp", "1"},
        {"tbsp", "2"}, {"tbsps", "2"}, {"tbs", "2"}, {"tb", "2"}, {"tbl", "2"}, {"tbls", "2"}, {"tblsp", "2"}, {"tblspn", "2"},
        {"c", "3"},
        {"pt", "4"}, {"pts", "4"},
        {"qt", "5"}, {"qts", "5"},
        {"gal", "6"}, {"gals", "6"}, {"ga", "6"},
        {"fl oz", "7"}, {"floz", "7"}, {"fl", "7"},
        {"oz", "8"}, {"ozs", "8"},
        {"lb", "9"}, {"lbs", "9"},
        {"g", "10"}, {"gr", "10"}, {"gm", "10"}, {"gms", "10"}, {"gramme", "10"}, {"grammes", "10"},
        {"kg", "11"}, {"kgs", "11"}, {"kilo", "11"}, {"kilos", "11"},
        {"mg", "12"},
        {"l", "13"}, {"lt", "13"}, {"ltr", "13"}, {"litre", "13"}, {"litres", "13"},
        {"ml", "14"}, {"mls", "14"}, {"millilitre", "14"}, {"millilitres", "14"},
        {"dl", "15"}, {"decilitre", "15"}, {"decilitres", "15"},
        {"cl", "16"}, {"centilitre", "16"}, {"centilitres", "16"},
        {"pn", "17"},
        {"ds", "18"},
        {"dr", "19"},
        {"cn", "20"},
        {"pkg", "21"}, {"pkgs", "21"}, {"pk", "21"}, {"pack", "21"},
        {"sl", "23"},
        {"bn", "25"},
        {"pc", "27"}, {"pcs", "27"},
        {"ea", "28"},
        {"sm", "29"},
        {"md", "30"}, {"med", "30"},
        {"lg", "31"}, {"lge", "31"},
        {"ct", "32"}, {"ctn", "32"},
        {"env", "37"},
        {"pkt", "39"}, {"pkts", "39"},
        {"doz", "51"},
        {"x", "56"}}

    Private Shared ReadOnly Units As Dictionary(Of String, Integer) = MakeUnits()

    Private Sub New()
    End Sub

    Private Shared Function MakeUnits() As Dictionary(Of String, Integer)
        Dim units As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To UnitNames.GetLength(0) - 1
            units(UnitNames(i, 0)) = i + 1
            units(UnitNames(i, 1)) = i + 1
        Next
        For i = 0 To UnitAbbreviations.GetLength(0) - 1
            units(UnitAbbreviations(i, 0)) = CInt(UnitAbbreviations(i, 1))
        Next
        Return units
    End Function

    ''' <summary>
    ''' Lower-case singular name of unit 1 to 56, for example "tablespoon".
    ''' </summary>
    Public Shared Function UnitStringSingular(unit As Integer) As String
        Return UnitNames(unit - 1, 0)
    End Function

    ''' <summary>
    ''' Lower-case plural name of unit 1 to 56, for example "tablespoons".
    ''' </summary>
    Public Shared Function UnitStringPlural(unit As Integer) As String
        Return UnitNames(unit - 1, 1)
    End Function

    ''' <summary>
    ''' Number of the unit that a word names ("tsp", "T", "c.", "lbs", "tablespoons", "fl. oz."),
    ''' or 0 when the word is no unit. Case does not matter except that "t" is teaspoon and "T"
    ''' tablespoon.
    ''' </summary>
    Public Shared Function FindUnit(word As String) As Integer
        If word Is Nothing Then Return 0
        Dim key = String.Join(" ", word.Replace(".", " ").Split(DirectCast(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
        If key = "t" Then Return 1
        If key = "T" Then Return 2
        Dim unit As Integer
        If Units.TryGetValue(key, unit) Then Return unit
        Return 0
    End Function

End Class
