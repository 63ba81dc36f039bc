Imports QuabeLix.Database
Imports QuabeLix.Database.Lexicon

''' <summary>
''' The lexicon as start-up loads it: a fresh Lexicon.db made from Lexicon.sql.
''' </summary>
Public Class LexiconTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder, so Common.Initialize builds a new lexicon database there.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>
    ''' The ingredient names and word positions are loaded before any test makes an
    ''' IngredientParser.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        Common.Initialize(_folder)
        Category.Initialize()
        IngredientName.LoadAll()
        WordPosition.LoadAll()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Common.Close()
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' The rename of category 6 and the reload as Initializer runs them, then the tree rules the
    ''' browse panels, filters and category strings rest on.
    ''' </summary>
    <Fact>
    Public Sub CategoryTreeReloadsWithEveryEntryAndDescendantsIncludingSelf()
        ' The rename goes straight to the database; the caches show it only after
        ' Category.Initialize reloads them.
        Common.LexiconDatabase.ExecuteNonQuery("UPDATE Category SET Name = 'other category' WHERE CategoryID = 6")
        Category.Initialize()

        ' The top-level categories come in this stored order, not sorted by ID.
        Assert.Equal({1, 2, 7, 4, 5, 3, 6}, Category.Children(0))
        Assert.Equal("other category", Category.Categories(6).Name)
        Assert.Equal(6, Category.Lookup("other category"))
        ' Only the whole new name is a Lookup key; its first word alone is not.
        Assert.False(Category.Lookup.ContainsKey("other"))
        ' No top-level category can be selected.
        Assert.All(Category.Children(0), Sub(id) Assert.False(Category.Categories(id).IsSelectable))
        ' Children has an entry for every category plus key 0 for the top level, even when a
        ' category has no children, as cake's empty list shows.
        Assert.Equal(Category.Categories.Count + 1, Category.Children.Count)

        Dim dessert = Category.Lookup("dessert")
        Dim cake = Category.Lookup("cake")
        Assert.True(Category.Categories(dessert).IsSelectable)
        Assert.True(Category.Categories(dessert).HasChildren)
        Assert.Contains(cake, Category.Children(dessert))
        Assert.Empty(Category.Children(cake))
        Assert.False(Category.Categories(cake).HasChildren)
        ' Descendants include the category itself: category 1's set is its children, dessert's
        ' children and 1.
        Assert.True(Category.Descendants(1).SetEquals(
            Category.Children(1).Concat(Category.Children(dessert)).Append(1)))
        ' A leaf's descendants are only itself.
        Assert.Equal({cake}, Category.Descendants(cake))
    End Sub

    ''' <summary>
    ''' An empty unitWord means no unit was found: Unit must be 0 and UnitText "". Otherwise Unit
    ''' must equal what Quantity.FindUnit gives for the word.
    ''' </summary>
    Private Shared Sub AssertParsed(quantityText As String, unitWord As String, text As String, name As String, line As String)
        Dim parsed = New IngredientParser().ParseLine(line)
        Assert.Equal(quantityText, parsed.QuantityText)
        Assert.Equal(If(unitWord = "", 0, Quantity.FindUnit(unitWord)), parsed.Unit)
        Assert.Equal(unitWord, parsed.UnitText)
        Assert.Equal(text, parsed.Text)
        Assert.Equal(name, parsed.IngredientName)
    End Sub

    <Fact>
    Public Sub ParseLineSplitsQuantityUnitAndText()
        AssertParsed("1 1/2", "tsp", "salt", "salt", "1 1/2 tsp salt")
        AssertParsed("2", "cloves", "garlic, minced", "garlic", "2 cloves garlic, minced")
        ' With no quantity or unit, the whole line is text, and the name is the first one found,
        ' lower-cased.
        AssertParsed("", "", "Salt and freshly ground black pepper to taste", "salt", "Salt and freshly ground black pepper to taste")
        ' A range is kept whole as the quantity text, "large" counts as the unit, and the name
        ' comes back singular and lower-case.
        AssertParsed("2-3", "large", "Eggs", "egg", "2-3 large Eggs")
        AssertParsed("½", "c.", "brown sugar", "brown sugar", "½ c. brown sugar")
        AssertParsed("0.5", "fl. oz.", "vanilla extract", "vanilla extract", "0.5 fl. oz. vanilla extract")
        ' No unit is read when a parenthesis follows the quantity, and "black beans" gives the
        ' singular name "black bean".
        AssertParsed("1", "", "(15 ounce) can black beans, drained", "black bean", "1 (15 ounce) can black beans, drained")
        AssertParsed("3", "", "tomatoes", "tomato", "3 tomatoes")
    End Sub

    ''' <summary>
    ''' A lexicon name that modifies the next word loses to the name that stands where the
    ''' ingredient stands; otherwise the longest and then the first name wins.
    ''' </summary>
    <Fact>
    Public Sub ParseLineTakesTheNameInTheIngredientsPlace()
        Dim parser = New IngredientParser()
        ' "milk" only modifies the next word here, so the name in the ingredient's place,
        ' "chocolate chip", wins.
        Assert.Equal("chocolate chip", parser.ParseLine("1/2 cup milk chocolate chips").IngredientName)
        Assert.Equal("chicken broth", parser.ParseLine("2 cups chicken broth or water").IngredientName)
        Assert.Equal("butter", parser.ParseLine("1 cup butter, softened, plus more for the pan").IngredientName)
        ' A word the lexicon does not know gives an empty name.
        Assert.Equal("", parser.ParseLine("1 cup kumquats").IngredientName)
    End Sub

    <Fact>
    Public Sub FindFirstOccurrencesTakesEachIngredientOnceInEitherForm()
        Dim text = "Beat the egg with the sugar and unsalted butter. Add the chicken broth, then the chicken " &
            "and more sugar. Season with SALT and add the eggs."
        ' "eggs" and "egg" both match the same word, the empty name and "saffron" match nothing,
        ' and "salt" must not match inside "unsalted".
        Dim found = New IngredientParser().FindFirstOccurrences(text,
            {"eggs", "chicken", "chicken broth", "sugar", "salt", "", "saffron", "egg"})

        ' The results follow text order, and matching ignores case, as "SALT" shows. "chicken" is
        ' found at "chicken and", because the longer name took the chicken of "chicken broth".
        ' Each pair is the start and the length of the text found.
        Dim expected = {("egg", text.IndexOf("egg ")), ("sugar", text.IndexOf("sugar")),
            ("chicken broth", text.IndexOf("chicken broth")), ("chicken", text.IndexOf("chicken and")),
            ("SALT", text.IndexOf("SALT"))}
        Assert.Equal(expected.Select(Function(e) (e.Item2, e.Item1.Length)),
                     found.Select(Function(p) (p.First, p.Second)))
    End Sub

End Class
