Imports QuabeLix.Database.Library
Imports QuabeLix.Database.Library.Import

''' <summary>
''' Imports the Meal-Master and MasterCook files of the Data folder as ImportDialog.DoWork does.
''' </summary>
Public Class ImportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own empty folder under the temp path, so the library and lexicon
    ''' databases made there start fresh and Dispose can delete them whole.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' Data files beside the test assembly; Import asserts that each holds exactly two recipes.
    ''' </summary>
    Private ReadOnly _mmf As String = Path.Combine(AppContext.BaseDirectory, "Data", "Recipes.mmf")
    Private ReadOnly _mx2 As String = Path.Combine(AppContext.BaseDirectory, "Data", "Recipes.mx2")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test opens both databases here and loads
    ''' the Category, Tag and Recipe caches from them, the lexicon before the library.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        Database.Lexicon.Common.Initialize(_folder)
        Database.Lexicon.Category.Initialize()
        Common.Initialize(_folder)
        Tag.Initialize()
        Recipe.Initialize()
    End Sub

    ''' <summary>
    ''' Both databases are closed before the folder is deleted recursively with everything in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Common.Close()
        Database.Lexicon.Common.Close()
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' The steps of ImportDialog.DoWork in one transaction (less the proper casing of the name,
    ''' which StrConv does on Windows only); a cancel before recipe number cancelAt rolls back and
    ''' cleans the caches as the dialog does.
    ''' </summary>
    Private Sub Import(ByVal filenames As String(), Optional ByVal cancelAt As Integer = -1)
        ' recipeIDs counts the recipes inserted so far, which cancelAt is compared with. tagIDs
        ' holds only the tags this import created. On cancel, both tell Cleanup which cache
        ' entries to drop.
        Dim recipeIDs As New HashSet(Of Integer)
        Dim tagIDs As New HashSet(Of Integer)
        ' One transaction covers every file, so a rollback undoes all the inserts of this call.
        Common.LibraryDatabase.BeginTransaction()
        Dim total = 0
        For Each filename In filenames
            total += If(filename.EndsWith(".mmf"), MmfImporter.GetRecipeCount(filename), Mx2Importer.GetRecipeCount(filename))
        Next
        ' For example, Import({_mx2, _mmf}, 3) expects four recipes in total.
        Assert.Equal(2 * filenames.Length, total)
        For Each filename In filenames
            ' CObj gives the If expression the type Object so that either importer fits; the calls
            ' on importer below are then bound late, at run time.
            Dim importer = If(filename.EndsWith(".mmf"), CObj(New MmfImporter()), New Mx2Importer())
            importer.LoadFromFile(filename)
            For index = 0 To importer.RecipeCount - 1
                ' The default of -1 never equals a count, so everything is imported. With {_mx2,
                ' _mmf} and 3, both mx2 recipes and the first mmf recipe are inserted, and the
                ' check before the second mmf recipe rolls back.
                If recipeIDs.Count = cancelAt Then
                    ' The database rollback does not touch the in-memory caches, so Cleanup is
                    ' called on them separately with the IDs this import added.
                    Common.LibraryDatabase.RollbackTransaction()
                    Recipe.Cleanup(recipeIDs)
                    Tag.Cleanup(tagIDs)
                    Return
                End If
                Dim newRecipe As Recipe = Nothing
                Dim categoryIDs As HashSet(Of Integer) = Nothing
                Dim tagNames As IEnumerable(Of String) = Nothing
                ' ParseRecipe fills the three ByRef outputs for the recipe at index.
                importer.ParseRecipe(index, newRecipe, categoryIDs, tagNames)
                Dim allTagIDs As New HashSet(Of Integer)
                For Each tagName In tagNames
                    ' Tags are matched by lower-case name. A tag that already exists, including
                    ' one made earlier in this import, is reused; only new tags are recorded in
                    ' tagIDs.
                    If Tag.Lookup.ContainsKey(tagName.ToLower()) Then
                        allTagIDs.Add(Tag.Lookup(tagName.ToLower()))
                    Else
                        Dim newTag = New Tag(tagName)
                        newTag.Insert()
                        allTagIDs.Add(newTag.TagID)
                        tagIDs.Add(newTag.TagID)
                    End If
                Next
                ' The category and tag links and recipeIDs use the RecipeID read after Insert.
                newRecipe.Insert()
                newRecipe.UpdateCategoryIDs(categoryIDs)
                newRecipe.UpdateTagIDs(allTagIDs)
                recipeIDs.Add(newRecipe.RecipeID)
            Next
        Next
        ' The commit is reached only when no cancel came.
        Common.LibraryDatabase.CommitTransaction()
    End Sub

    ''' <summary>
    ''' Looks a recipe up by its exact stored name; First throws, failing the test, when no recipe
    ''' has that name.
    ''' </summary>
    Private Shared Function Find(ByVal name As String) As Recipe
        Return Recipe.FindByRecipeID(Recipe.RecipeNames.First(Function(p) p.Value = name).Key)
    End Function

    ''' <summary>
    ''' The callers check only recipes with at most one tag, so the order of the joined names does
    ''' not matter there.
    ''' </summary>
    Private Shared Function TagNames(ByVal recipeID As Integer) As String
        Return String.Join(",", Recipe.RecipeTags(recipeID).Select(Function(id) Tag.Tags(id).Name))
    End Function

    <Fact>
    Public Sub ImportStoresEveryFieldCategoryAndNewUserCategory()
        ' Closing and reopening the library and reloading the caches makes the asserts read what
        ' was stored, not what the import left in memory.
        Import({_mmf, _mx2})
        Common.Close()
        Common.Initialize(_folder)
        Tag.Initialize()
        Recipe.Initialize()

        ' Two-column ingredients read the left column first; "-sliced" continues its line.
        Dim pie = Find("APPLE CRUMB PIE")
        Assert.Equal(String.Join(vbCrLf, "6 c Tart apples; peeled and sliced", "3/4 c Sugar", "1 ts Cinnamon", "1/2 c Butter", "TOPPING", "1 c Flour"), pie.Ingredients)
        Assert.Equal("Heat the oven to 400 degrees. Toss the apples with the sugar and the cinnamon." & vbCrLf &
                     "Crumble the topping over the apples and bake 45 minutes.", pie.Directions)
        Assert.Equal(8, pie.Servings)
        Assert.Equal({114}, Recipe.RecipeCategories(pie.RecipeID))
        Assert.Equal("Desserts", TagNames(pie.RecipeID))

        Dim bread = Find("Garlic Bread")
        Assert.Equal("1 Loaf French bread" & vbCrLf & "4 tb Butter; softened", bread.Ingredients)
        Assert.Equal(4, bread.Servings)
        Assert.Equal({107, 601}, Recipe.RecipeCategories(bread.RecipeID).OrderBy(Function(id) id))
        Assert.Empty(Recipe.RecipeTags(bread.RecipeID))

        Dim curry = Find("Chicken Curry")
        Assert.Equal(String.Join(vbCrLf, "1 1/2 pounds chicken thighs, cubed", "SAUCE", "2 tablespoons curry powder"), curry.Ingredients)
        Assert.Equal("Brown the chicken." & vbCrLf & "Stir in the curry powder; simmer 25 minutes.", curry.Directions)
        Assert.Equal({"Ana Pérez", "Family recipe", "http://example.com/curry"}, {curry.Author, curry.Source, curry.WebAddress})
        Assert.Equal("Better the next day." & vbCrLf & vbCrLf & "Per serving: 420 Calories", curry.Notes)
        Assert.Equal({4, 20, 65}, {curry.Servings.Value, curry.PreparationTime.Value, curry.TotalTime.Value})
        Assert.Equal({102, 205}, Recipe.RecipeCategories(curry.RecipeID).OrderBy(Function(id) id))
        Assert.Equal("Spicy Food", TagNames(curry.RecipeID))

        Dim lemonade = Find("Lemonade")
        Assert.Equal({"2 quarts", "Cool Drinks", "6 lemons"}, {lemonade.Yield, lemonade.Cookbook, lemonade.Ingredients})
        Assert.Null(lemonade.Servings)
        Assert.Equal({109}, Recipe.RecipeCategories(lemonade.RecipeID))
        Assert.Equal("Summer Drinks", TagNames(lemonade.RecipeID))

        ' Exactly three names remain across both files, so a tag was not created twice.
        Assert.Equal({"Desserts", "Spicy Food", "Summer Drinks"}, Tag.Tags.Values.Select(Function(t) t.Name).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub DamagedMx2FileRaisesXmlException()
        ' Counting the recipes is enough to read the damaged file and raise the XML error.
        Assert.Throws(Of System.Xml.XmlException)(Function() Mx2Importer.GetRecipeCount(Path.Combine(AppContext.BaseDirectory, "Data", "Damaged.mx2")))
    End Sub

    ''' <summary>
    ''' Cancelled at the third recipe: the second import has made new tags and filed recipes under
    ''' the first import's tag and category, and all of it must leave the caches.
    ''' </summary>
    <Fact>
    Public Sub CancelledImportLeavesCachesAsBefore()
        Import({_mmf})
        ' The state after a finished import is the baseline that the cancelled import must return
        ' to.
        Dim before = Snapshot()
        Import({_mx2, _mmf}, 3)
        Assert.Equal(before, Snapshot())
    End Sub

    ''' <summary>
    ''' Flattens the caches into one string, each sorted by key or ID so that dictionary and set
    ''' order cannot make two equal states differ; "/" ends each cache.
    ''' </summary>
    Private Shared Function Snapshot() As String
        Return String.Join("|", Recipe.RecipeIDs.OrderBy(Function(id) id)) & "/" &
            String.Join("|", Recipe.RecipeNames.OrderBy(Function(p) p.Key)) & "/" &
            String.Join("|", Tag.Lookup.OrderBy(Function(p) p.Key)) & "/" &
            Sets(Recipe.RecipeCategories) & Sets(Recipe.RecipeTags) & Sets(Recipe.CategoryRecipes) & Sets(Recipe.TagRecipes) & Sets(Recipe.CookbookRecipes)
    End Function

    ''' <summary>
    ''' Generic over the key type, so one helper serves every cache. For example, {5: {3, 1}, 2:
    ''' {4}} gives "2:4|5:1,3/".
    ''' </summary>
    Private Shared Function Sets(Of TKey)(ByVal cache As Dictionary(Of TKey, HashSet(Of Integer))) As String
        Return String.Join("|", cache.OrderBy(Function(p) p.Key).Select(Function(p) p.Key.ToString() & ":" & String.Join(",", p.Value.OrderBy(Function(id) id)))) & "/"
    End Function

End Class
