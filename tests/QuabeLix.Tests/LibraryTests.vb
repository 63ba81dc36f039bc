Imports QuabeLix.Database
Imports QuabeLix.Database.Library

''' <summary>
''' The recipe library as the program drives it: a fresh Library.db and Lexicon.db loaded in the
''' start-up order, the first commit's edit commands wrapped as the windows wrap them and recorded
''' on an UndoProvider, with the caches checked against what a reload reads back.
''' </summary>
Public Class LibraryTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under a new GUID in the temp path, so the Library.db
    ''' and Lexicon.db of one test never share files with another; Dispose deletes the folder and
    ''' everything in it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' One UndoProvider per test. Each command is executed first and recorded afterwards, and Undo
    ''' and Redo then walk the recorded commands in reverse order of AddEditCommand.
    ''' </summary>
    Private ReadOnly _undo As New UndoProvider

    ''' <summary>
    ''' Keeps the start-up order: the lexicon is opened and its categories loaded, then the library
    ''' is opened, and only then are the library caches filled by Reload.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_folder)
        Lexicon.Common.Initialize(_folder)
        Lexicon.Category.Initialize()
        Common.Initialize(_folder)
        Reload()
    End Sub

    ''' <summary>
    ''' Closes in the reverse order of opening, library before lexicon, and deletes the folder only
    ''' after both are closed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Common.Close()
        Lexicon.Common.Close()
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' The cache loads of start-up (and of EditTagsWindow after a failed save).
    ''' </summary>
    Private Shared Sub Reload()
        ' Tags are loaded before recipes, as at start-up. The tests call Reload after each change,
        ' so the caches that the commands updated in place must match what is read back from the
        ' database.
        Tag.Initialize()
        Recipe.Initialize()
    End Sub

    ''' <summary>
    ''' Returns the lexicon's ID for a category name. The tests rely on Lookup finding names such as
    ''' cake, pie, beef and vegetables in a freshly initialized lexicon.
    ''' </summary>
    Private Shared Function Category(ByVal name As String) As Integer
        Return Lexicon.Category.Lookup(name)
    End Function

    ''' <summary>
    ''' Inserts the recipe directly, outside any command, transaction or undo record, and then sets
    ''' its categories. RecipeID is read only after Insert has assigned it, and with no categoryIDs
    ''' the category set is empty.
    ''' </summary>
    Private Shared Function AddRecipe(ByVal r As Recipe, ParamArray categoryIDs() As Integer) As Integer
        r.Insert()
        r.UpdateCategoryIDs(New HashSet(Of Integer)(categoryIDs))
        Return r.RecipeID
    End Function

    ''' <summary>
    ''' Inserts a tag outside any command and returns the TagID assigned by Insert.
    ''' </summary>
    Private Shared Function AddTag(ByVal name As String) As Integer
        Dim t As New Tag(name)
        t.Insert()
        Return t.TagID
    End Function

    ''' <summary>
    ''' MealPlannerPanel's RevertRemoveCalendarRecipe and RevertAddCalendarRecipe, as the data calls
    ''' they make.
    ''' </summary>
    Private Shared Function ReAddEntry(ByVal o As Object) As Object
        ' Inserts the same CalendarRecipe object again. The planner tests check that the entry
        ' keeps its CalendarRecipeID afterwards. The object is returned so that EditCommand can
        ' hand it to the next undo or redo.
        DirectCast(o, CalendarRecipe).Insert()
        Return o
    End Function

    Private Shared Function RemoveEntry(ByVal o As Object) As Object
        ' Deletes only by ID. The object still holds that ID, so ReAddEntry or
        ' CalendarRecipe.Undelete can bring the row back under it.
        CalendarRecipe.Delete(DirectCast(o, CalendarRecipe).CalendarRecipeID)
        Return o
    End Function

    ''' <summary>
    ''' Builds a set so that the assertions compare membership without regard to order; duplicate
    ''' values collapse into one.
    ''' </summary>
    Private Shared Function IDs(ParamArray values() As Integer) As HashSet(Of Integer)
        Return New HashSet(Of Integer)(values)
    End Function

    ''' <summary>
    ''' RecipeEditDialog.SaveChanges for a new recipe and then for an edit of it: each save one
    ''' RecipeEditDialogEditCommand inside a TransactionalRecipeEditCommand, undone and redone.
    ''' </summary>
    <Fact>
    Public Sub AddAndEditRecipeThroughTheEditDialogUndoAndRedo()
        ' The categories and the tag must exist before the dialog's commands are built, because
        ' those commands take their IDs.
        Dim cake = Category("cake"), pie = Category("pie")
        Dim quick = AddTag("Quick")

        ' InactiveTime is left as Nothing, and after a reload it must still read back as null
        ' rather than zero.
        Dim newRecipe As New Recipe With {.Name = "Lemon Cake", .Description = "Tangy", .Ingredients = "2 lemons",
            .Directions = "Bake.", .Variations = "", .Notes = "", .Cookbook = "Family", .Website = "", .WebAddress = "",
            .Source = "Gran", .Author = "", .Yield = "1 cake", .Servings = 8, .PreparationTime = 20, .CookingTime = 40,
            .InactiveTime = Nothing, .TotalTime = 60}
        ' RecipeID is 0 because the recipe has no ID yet. After Execute, the photo object holds
        ' the new recipe's ID (asserted below), and the category and tag commands are also built
        ' with ID 0.
        Dim photo As New RecipePhoto With {.Filename = "a.jpg", .RecipeID = 0, .SortOrder = 2}
        ' The dialog command is wrapped in a transaction. The text given here becomes the undo
        ' description, which is asserted right after recording.
        Dim add As New TransactionalRecipeEditCommand(Common.LibraryDatabase, New RecipeEditDialogEditCommand(newRecipe, New IRecipeEditCommand() {
            New RecipeCategoriesEditCommand(0, IDs(cake)), New RecipeTagsEditCommand(0, IDs(quick)), New AddRecipePhotoEditCommand(photo)}), "Add Lemon Cake")
        ' The command runs here and is recorded afterwards, as the dialog does.
        add.Execute()
        _undo.AddEditCommand(add)
        ' The new recipe's ID is available only from the command after Execute. The redo of this
        ' add must keep the same ID, so that the later edit command, built with this ID, still
        ' targets the right recipe.
        Dim id = add.RecipeID

        ' Run both before and after Reload, so that the in-place cache updates and the stored rows
        ' must agree: the name, the Family cookbook, the cake category, the Quick tag and exactly
        ' one photo.
        Dim checkAdded =
            Sub()
                Assert.True(id > 0)
                Assert.Contains(id, Recipe.RecipeIDs)
                Assert.Equal("Lemon Cake", Recipe.RecipeNames(id))
                Assert.Contains(id, Recipe.CookbookRecipes("Family"))
                Assert.Contains(id, Recipe.CategoryRecipes(cake))
                Assert.Contains(id, Recipe.TagRecipes(quick))
                Assert.Equal(1, Recipe.RecipePhotoCount(id))
                Assert.Equal("a.jpg", RecipePhoto.FindAllByRecipeID(id).Single().Filename)
            End Sub
        checkAdded()
        Assert.Equal("Add Lemon Cake", _undo.GetUndoDescription())
        Assert.Equal(id, photo.RecipeID)
        Reload()
        checkAdded()

        ' The second save of the dialog works on the reloaded recipe.
        Dim edited = Recipe.FindByRecipeID(id)
        ' The reloaded recipe shows that nullable fields round-trip: Servings 8 stays 8, and
        ' InactiveTime stays null.
        Assert.Equal(8, edited.Servings)
        Assert.Null(edited.InactiveTime)
        Assert.Equal("Gran", edited.Source)
        edited.Name = "Lemon Pie"
        ' An empty cookbook is a key of its own, "". The Family key is then dropped entirely
        ' rather than left with an empty set.
        edited.Cookbook = ""
        ' Nothing stores NULL; checkEdited reads back a null Servings, not 0.
        edited.Servings = Nothing
        ' Only a categories command is passed, so the tags are left alone; Quick is still on the
        ' recipe after the final redo.
        Dim edit As New TransactionalRecipeEditCommand(Common.LibraryDatabase, New RecipeEditDialogEditCommand(edited, New IRecipeEditCommand() {
            New RecipeCategoriesEditCommand(id, IDs(pie))}), "Edit Lemon Pie")
        edit.Execute()
        _undo.AddEditCommand(edit)

        Dim checkEdited =
            Sub()
                Assert.Equal("Lemon Pie", Recipe.RecipeNames(id))
                ' Family had only this recipe, so moving it away removes the key from
                ' CookbookRecipes.
                Assert.False(Recipe.CookbookRecipes.ContainsKey("Family"))
                Assert.Contains(id, Recipe.CookbookRecipes(""))
                ' The category set is replaced, not merged: {cake} becomes {pie}, and cake's
                ' recipe set loses the ID.
                Assert.Equal(IDs(pie), Recipe.RecipeCategories(id))
                Assert.DoesNotContain(id, Recipe.CategoryRecipes(cake))
                Assert.Contains(id, Recipe.CategoryRecipes(pie))
                Dim stored = Recipe.FindByRecipeID(id)
                Assert.Equal("Lemon Pie", stored.Name)
                Assert.Null(stored.Servings)
                ' Fields the edit did not touch, such as TotalTime and Ingredients, come back
                ' unchanged from the stored row.
                Assert.Equal(60, stored.TotalTime)
                Assert.Equal("2 lemons", stored.Ingredients)
            End Sub
        checkEdited()
        Reload()
        checkEdited()

        ' The first Undo reverts only the edit: the name and Servings return, and checkAdded
        ' passes again with cake and Family.
        _undo.Undo()
        Assert.Equal("Lemon Cake", Recipe.FindByRecipeID(id).Name)
        Assert.Equal(8, Recipe.FindByRecipeID(id).Servings)
        checkAdded()

        ' The second Undo reverts the add as a soft delete. The ID moves to DeletedIDs, the
        ' category and tag sets are emptied but still present, and the photo rows no longer come
        ' back from FindAllByRecipeID.
        _undo.Undo()
        Dim checkRemoved =
            Sub()
                Assert.DoesNotContain(id, Recipe.RecipeIDs)
                Assert.Contains(id, Recipe.DeletedIDs)
                Assert.Empty(Recipe.RecipeCategories(id))
                Assert.Empty(Recipe.RecipeTags(id))
                Assert.DoesNotContain(id, Recipe.CategoryRecipes(cake))
                Assert.False(Recipe.RecipePhotoCount.ContainsKey(id))
                Assert.Empty(RecipePhoto.FindAllByRecipeID(id))
            End Sub
        checkRemoved()
        Reload()
        checkRemoved()

        ' Redo of the add restores the same RecipeID, and the second Redo then reapplies the edit
        ' to it.
        _undo.Redo()
        Assert.Equal(id, add.RecipeID)
        checkAdded()
        _undo.Redo()
        checkEdited()
        Reload()
        checkEdited()
        ' The Quick tag, set by the add, survives the redo of an edit that changed only
        ' categories.
        Assert.Equal(IDs(quick), Recipe.RecipeTags(id))
    End Sub

    ''' <summary>
    ''' MainWindow.DeleteRecipe: photo deletes, the planner entries and the recipe in one
    ''' MultiRecipeEditCommand inside a transaction; then Application.CleanUp's commits.
    ''' </summary>
    <Fact>
    Public Sub DeleteRecipeWithPhotosAndPlannerEntriesUndoThenCommitDeletes()
        ' This recipe must survive the purge: after CommitDeletes, RecipeIDs holds only this ID.
        Dim keep = AddRecipe(New Recipe With {.Name = "Keep"})
        ' Stew appears in several caches (the Winter cookbook, favorites and the beef category),
        ' and each of them is checked after the purge.
        Dim id = AddRecipe(New Recipe With {.Name = "Stew", .Cookbook = "Winter", .Favorite = True}, Category("beef"))
        ' Two photos and two planner entries on consecutive days, both inside the week that is
        ' searched later.
        For i = 1 To 2
            Dim p As New RecipePhoto With {.RecipeID = id, .Filename = i & ".jpg", .SortOrder = i}
            p.Insert()
            Dim c As New CalendarRecipe With {.RecipeID = id, .CalendarDate = "2024/03/0" & i, .SortOrder = 1}
            c.Insert()
        Next
        ' A thumbnail named by recipe ID in the Thumbnails folder; after the commits it must no
        ' longer exist.
        Dim thumbnail = Path.Combine(_folder, "Thumbnails", id & ".jpg")
        File.WriteAllText(thumbnail, "")
        ' The entry IDs are captured before the delete, so the undo can be checked to restore
        ' exactly these IDs.
        Dim calendarIDs = CalendarRecipe.FindByRecipeID(id)

        ' Same order as MainWindow.DeleteRecipe: each photo, then the recipe's planner entries,
        ' then the recipe itself, all in one transaction.
        Dim commands As New List(Of IRecipeEditCommand)
        For Each photo In RecipePhoto.FindAllByRecipeID(id)
            commands.Add(New DeleteRecipePhotoEditCommand(photo.RecipePhotoID))
        Next
        commands.Add(New DeleteCalendarRecipesEditCommand(id, CalendarRecipe.FindByRecipeID(id)))
        commands.Add(New DeleteRecipeEditCommand(id))
        Dim transCommand As New TransactionalRecipeEditCommand(Common.LibraryDatabase, New MultiRecipeEditCommand(commands, "Delete Stew"))
        transCommand.Execute()
        _undo.AddEditCommand(transCommand)

        Assert.Equal(id, transCommand.RecipeID)
        Assert.Equal("Delete Stew", _undo.GetUndoDescription())
        Dim checkDeleted =
            Sub()
                Assert.DoesNotContain(id, Recipe.RecipeIDs)
                Assert.Contains(id, Recipe.DeletedIDs)
                ' The delete is soft: the name stays in RecipeNames until CommitDeletes purges it.
                Assert.Equal("Stew", Recipe.RecipeNames(id))
                Assert.False(Recipe.RecipePhotoCount.ContainsKey(id))
                Assert.Empty(CalendarRecipe.FindByRecipeID(id))
                Assert.Empty(CalendarRecipe.FindByDateRange("2024/03/01", "2024/03/07"))
            End Sub
        checkDeleted()
        Reload()
        checkDeleted()

        ' Undo brings back the recipe, both photo counts and the same planner entry IDs, and
        ' leaves DeletedIDs empty.
        _undo.Undo()
        Assert.Contains(id, Recipe.RecipeIDs)
        Assert.Empty(Recipe.DeletedIDs)
        Assert.Equal(2, Recipe.RecipePhotoCount(id))
        Assert.Equal(calendarIDs, CalendarRecipe.FindByRecipeID(id))
        Reload()
        Assert.Contains(id, Recipe.RecipeIDs)
        Assert.Equal(2, Recipe.RecipePhotoCount(id))

        _undo.Redo()
        checkDeleted()

        ' Application.CleanUp: the photo files are listed before their rows are purged.
        Recipe.CommitDeletes()
        ' The planner rows are purged before the photo list is taken.
        CalendarRecipe.CommitDeletes()
        ' FindAllDeleted lists the soft-deleted photo rows. It is read before
        ' RecipePhoto.CommitDeletes because after the purge it returns nothing, and the file names
        ' would be gone.
        Assert.Equal({"1.jpg", "2.jpg"}, RecipePhoto.FindAllDeleted().Select(Function(p) p.Filename).OrderBy(Function(f) f))
        RecipePhoto.CommitDeletes()

        ' After the purge, every cache has lost the ID. FavoriteIDs is empty, the Winter key is
        ' gone, and FindByRecipeID returns Nothing.
        Dim checkPurged =
            Sub()
                Assert.Equal(IDs(keep), Recipe.RecipeIDs)
                Assert.Empty(Recipe.DeletedIDs)
                Assert.False(Recipe.RecipeNames.ContainsKey(id))
                Assert.False(Recipe.RecipeCategories.ContainsKey(id))
                Assert.DoesNotContain(id, Recipe.CategoryRecipes(Category("beef")))
                Assert.Empty(Recipe.FavoriteIDs)
                Assert.False(Recipe.CookbookRecipes.ContainsKey("Winter"))
                Assert.Null(Recipe.FindByRecipeID(id))
                Assert.Empty(RecipePhoto.FindAllDeleted())
            End Sub
        checkPurged()
        ' One of the three commits removed the thumbnail file along with the rows.
        Assert.False(File.Exists(thumbnail))
        Reload()
        checkPurged()
        ' The full-text rows are purged too, so the name is no longer found.
        Assert.Empty(Recipe.FindRecipeIDsByFullTextSearch("Name", "stew"))
        ' COUNT(*) comes back from SQLite as a Long, hence 0L.
        Assert.Equal(0L, Common.LibraryDatabase.ExecuteScalar("SELECT COUNT(*) FROM CalendarRecipe"))
    End Sub

    ''' <summary>
    ''' The three toggles of the recipe display, each executed, recorded and undone.
    ''' </summary>
    <Fact>
    Public Sub ToggleFavoriteTrySoonAndPreparedThenUndo()
        Dim id = AddRecipe(New Recipe With {.Name = "Soup"})
        ' Each entry holds a command, the live cache set it should change, a getter for the stored
        ' flag and the expected undo text. The sets are read only once, so the checks after Reload
        ' rely on Reload refilling these same set objects.
        Dim toggles As (Command As IRecipeEditCommand, IDs As HashSet(Of Integer), Flag As Func(Of Recipe, Boolean), Description As String)() = {
            (New ToggleFavoriteRecipeEditCommand(id), Recipe.FavoriteIDs, Function(r) r.Favorite, "Add Recipe to Favorites List"),
            (New ToggleTrySoonRecipeEditCommand(id), Recipe.TrySoonIDs, Function(r) r.TrySoon, "Add Recipe to Try Soon List"),
            (New TogglePreparedRecipeEditCommand(id), Recipe.PreparedIDs, Function(r) r.Prepared, "Add Recipe to Prepared List")}

        ' Each toggle is executed and undone before the next one, so every set is empty again and
        ' the toggles do not affect each other.
        For Each toggle In toggles
            toggle.Command.Execute()
            _undo.AddEditCommand(toggle.Command)
            Assert.Equal(toggle.Description, _undo.GetUndoDescription())
            Assert.Equal(IDs(id), toggle.IDs)
            Reload()
            Assert.Equal(IDs(id), toggle.IDs)
            Assert.True(toggle.Flag(Recipe.FindByRecipeID(id)))

            _undo.Undo()
            Assert.Empty(toggle.IDs)
            Reload()
            Assert.Empty(toggle.IDs)
            Assert.False(toggle.Flag(Recipe.FindByRecipeID(id)))
        Next
    End Sub

    ''' <summary>
    ''' EditTagsWindow: a rename and a merge into one tag, an added tag, a convert to a category
    ''' and a delete, applied by ApplyChanges in one transaction, then undone and redone.
    ''' </summary>
    <Fact>
    Public Sub EditUserCategoriesAddRenameMergeConvertDeleteUndoAndRedo()
        ' Four tags, one lexicon category and four recipes, one of which is soft-deleted before
        ' the window opens.
        Dim soup = AddTag("soup"), stew = AddTag("stew"), old = AddTag("old"), veg = AddTag("veg")
        Dim vegetables = Category("vegetables")
        Dim r1 = AddRecipe(New Recipe With {.Name = "One"})
        Dim r2 = AddRecipe(New Recipe With {.Name = "Two"})
        Dim r3 = AddRecipe(New Recipe With {.Name = "Three"})
        Dim deleted = AddRecipe(New Recipe With {.Name = "Deleted"})
        Recipe.UpdateTagIDs(r1, IDs(soup))
        Recipe.UpdateTagIDs(r2, IDs(stew, veg))
        Recipe.UpdateTagIDs(r3, IDs(old, soup))
        Recipe.UpdateTagIDs(deleted, IDs(old))
        ' The deleted recipe keeps its tag rows, so old's recipe set still lists it; the counts
        ' built below exclude it.
        Recipe.Delete(deleted)
        Reload()

        ' The window's staged edits: stew merged into soup under the name "Soups", veg converted
        ' into the vegetables category, old deleted and "Quick" added.
        Dim items As New List(Of EditTagItem)
        For Each t In Tag.Tags.Values
            ' Each item's count is the number of recipes using the tag, less the soft-deleted
            ' ones.
            items.Add(New EditTagItem(t.TagID, t.Name, Recipe.TagRecipes(t.TagID).Except(Recipe.DeletedIDs).Count))
        Next
        ' Soup is renamed and takes stew by merge. For example, soup had {r1, r3} and stew had
        ' {r2}, so the merged tag holds {r1, r2, r3}.
        Dim soupItem = items.Single(Function(i) i.TagID = soup)
        soupItem.Name = "Soups"
        soupItem.MergeTagIDs.Add(stew)
        ' Only soup remains in the list, so stew, old and veg go away through tagsToDelete instead
        ' of the items.
        items.RemoveAll(Function(i) i.TagID <> soup)
        ' TagID 0 marks a tag to be added. AddTagsEditCommand gives it an ID, which is found later
        ' by Lookup("quick"); the lookup keys are lower-case.
        items.Add(New EditTagItem(0, "Quick", 0))
        Dim tagsToDelete = IDs(stew, veg, old)
        ' Maps each category to the tags whose recipes should get it: the recipes tagged veg, here
        ' r2, gain vegetables.
        Dim categoryTags As New Dictionary(Of Integer, HashSet(Of Integer)) From {{vegetables, IDs(veg)}}

        ' The four commands run in this list order inside one MultiEditCommand.
        ' ConvertTagsEditCommand comes before MergeAndDeleteTagsEditCommand, which deletes veg.
        Dim editCommands As New MultiEditCommand(New IEditCommand() {New RenameTagsEditCommand(items), New AddTagsEditCommand(items),
            New ConvertTagsEditCommand(categoryTags), New MergeAndDeleteTagsEditCommand(items, tagsToDelete)}, "Edit User Categories")
        ' The whole set of edits runs in one transaction and is recorded as a single undo step
        ' under the MultiEditCommand's description.
        Dim transactionCommand As New TransactionalEditCommand(Common.LibraryDatabase, editCommands)
        transactionCommand.Execute()
        _undo.AddEditCommand(transactionCommand)
        Assert.Equal("Edit User Categories", _undo.GetUndoDescription())

        Dim checkApplied =
            Sub()
                ' After the edits, only soup and quick remain in Tags, the Lookup keys are the
                ' lower-cased names, TagRecipes has exactly those two keys, and r2 and r3 each
                ' carry only soup.
                Dim quick = Tag.Lookup("quick")
                Assert.Equal({soup, quick}, Tag.Tags.Keys.OrderBy(Function(k) k))
                Assert.Equal("Soups", Tag.Tags(soup).Name)
                Assert.Equal({"quick", "soups"}, Tag.Lookup.Keys.OrderBy(Function(k) k))
                Assert.Equal(IDs(r1, r2, r3), Recipe.TagRecipes(soup))
                Assert.Empty(Recipe.TagRecipes(quick))
                Assert.Equal(2, Recipe.TagRecipes.Count)
                Assert.Equal(IDs(soup), Recipe.RecipeTags(r2))
                Assert.Equal(IDs(soup), Recipe.RecipeTags(r3))
                Assert.Equal(IDs(vegetables), Recipe.RecipeCategories(r2))
                Assert.Equal(IDs(r2), Recipe.CategoryRecipes(vegetables))
                ' A deleted recipe keeps the IDs of deleted tags, for an undo of its delete.
                Assert.Equal(IDs(old), Recipe.RecipeTags(deleted))
            End Sub
        Dim checkUndone =
            Sub()
                ' Undo restores all four tags under their old names and links, including the
                ' deleted recipe under old, and r2 loses the vegetables category.
                Assert.Equal({soup, stew, old, veg}, Tag.Tags.Keys.OrderBy(Function(k) k))
                Assert.Equal("soup", Tag.Tags(soup).Name)
                Assert.Equal({"old", "soup", "stew", "veg"}, Tag.Lookup.Keys.OrderBy(Function(k) k))
                Assert.Equal(IDs(r2), Recipe.TagRecipes(stew))
                Assert.Equal(IDs(r3, deleted), Recipe.TagRecipes(old))
                Assert.Equal(IDs(r1, r3), Recipe.TagRecipes(soup))
                Assert.Equal(IDs(stew, veg), Recipe.RecipeTags(r2))
                Assert.Equal(IDs(old, soup), Recipe.RecipeTags(r3))
                Assert.Empty(Recipe.RecipeCategories(r2))
                Assert.Empty(Recipe.CategoryRecipes(vegetables))
            End Sub
        checkApplied()
        Reload()
        checkApplied()

        ' A single undo step reverses all four commands.
        _undo.Undo()
        checkUndone()
        Reload()
        checkUndone()

        ' Redo reapplies the whole set, and the same checks then hold both from the caches and
        ' after a reload.
        _undo.Redo()
        checkApplied()
        Reload()
        checkApplied()
    End Sub

    ''' <summary>
    ''' What the filters ask of the library: full-text fields, the text of all fields, servings
    ''' and time comparisons (a missing value meaning NULL), categories over a category's
    ''' descendants, cookbooks and photos.
    ''' </summary>
    <Fact>
    Public Sub FindRecipesForTheFilters()
        ' Recipe a is only in cake and b only in dessert, so the descendant walk below finds both
        ' only if Descendants(dessert) includes cake.
        Dim dessert = Category("dessert"), cake = Category("cake")
        ' Each recipe differs in the fields the filters test. Recipe c has no Cookbook, Servings
        ' or TotalTime.
        Dim a = AddRecipe(New Recipe With {.Name = "Lemon Cake", .Ingredients = "Flour, sugar", .Cookbook = "Family",
                                           .Servings = 8, .TotalTime = 90}, cake)
        Dim b = AddRecipe(New Recipe With {.Name = "Garlic Bread", .Ingredients = "Garlic, bread", .Notes = "Add lemon zest",
                                           .Cookbook = "Family", .Servings = 4, .TotalTime = 15}, dessert)
        Dim c = AddRecipe(New Recipe With {.Name = "Chicken", .Directions = "Roast the chicken with garlic"}, Category("chicken"))
        ' Only recipe a gets a photo; RecipePhotoCount is checked at the end.
        Dim photo As New RecipePhoto With {.RecipeID = a, .Filename = "a.jpg", .SortOrder = 1}
        photo.Insert()
        Reload()

        ' Matching ignores case: "lemon" finds "Lemon Cake", and "GARLIC" finds b's ingredients.
        ' "RecipeFullText" searches every field, so "Lemon" also matches b through its notes.
        Assert.Equal(IDs(a), Recipe.FindRecipeIDsByFullTextSearch("Name", "lemon"))
        Assert.Equal(IDs(b), Recipe.FindRecipeIDsByFullTextSearch("Ingredients", "GARLIC"))
        Assert.Equal(IDs(a, b), Recipe.FindRecipeIDsByFullTextSearch("RecipeFullText", "Lemon"))
        Assert.Equal(IDs(b, c), Recipe.FindRecipeIDsByFullTextSearch("RecipeFullText", "garlic"))
        ' Every word must match: b has garlic but no roast, so only c is returned.
        Assert.Equal(IDs(c), Recipe.FindRecipeIDsByFullTextSearch("RecipeFullText", "roast garlic"))
        ' Raw user text: quotes, colons and operator words are searched as plain words.
        Assert.Equal(IDs(c), Recipe.FindRecipeIDsByFullTextSearch("RecipeFullText", """garlic"" roast"))
        ' "OR" and "NEAR" are searched as plain words, and no recipe contains them, so nothing
        ' matches.
        Assert.Empty(Recipe.FindRecipeIDsByFullTextSearch("RecipeFullText", "chicken: OR NEAR"))
        ' A field argument that is not one of the searchable names throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() Recipe.FindRecipeIDsByFullTextSearch("Name; DROP TABLE Recipe", "x"))

        ' The comparison is made against the column value, which is 8 for a and 4 for b, while c
        ' has NULL. A NULL never satisfies a comparison, so "<> 4" returns only a, not c.
        Assert.Equal(IDs(a), Recipe.FindRecipeIDsWhere("Servings", ">=", 5))
        Assert.Equal(IDs(a), Recipe.FindRecipeIDsWhere("Servings", "<>", 4))
        Assert.Equal(IDs(b), Recipe.FindRecipeIDsWhere("TotalTime", "<", 30))
        Assert.Equal(IDs(a, b), Recipe.FindRecipeIDsWhere("TotalTime", "<=", 90))
        ' A Nothing value turns "=" into a test for NULL (giving c) and "<>" into a test for not
        ' NULL (giving a and b); ">" with Nothing matches nothing.
        Assert.Equal(IDs(c), Recipe.FindRecipeIDsWhere("Servings", "=", Nothing))
        Assert.Equal(IDs(a, b), Recipe.FindRecipeIDsWhere("Servings", "<>", Nothing))
        Assert.Empty(Recipe.FindRecipeIDsWhere("Servings", ">", Nothing))
        ' An operator outside the accepted set throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() Recipe.FindRecipeIDsWhere("Servings", "= 1 OR 1 =", 1))

        ' The category filter takes the union over the category and all of its descendants: cake
        ' gives a and dessert gives b, while c, in chicken, is left out.
        Dim inDessert As New HashSet(Of Integer)
        For Each categoryID In Lexicon.Category.Descendants(dessert)
            inDessert.UnionWith(Recipe.CategoryRecipes(categoryID))
        Next
        Assert.Equal(IDs(a, b), inDessert)
        ' CategoryRecipes has a key for every lexicon category, including categories that have no
        ' recipes.
        Assert.Equal(Lexicon.Category.Categories.Count, Recipe.CategoryRecipes.Count)

        ' A recipe with no Cookbook set is listed under the key "".
        Assert.Equal({"", "Family"}, Recipe.CookbookRecipes.Keys.OrderBy(Function(k) k))
        Assert.Equal(IDs(a, b), Recipe.CookbookRecipes("Family"))
        Assert.Equal(IDs(c), Recipe.CookbookRecipes(""))
        ' Only recipes that have photos appear as keys.
        Assert.Equal({a}, Recipe.RecipePhotoCount.Keys)
    End Sub

    ''' <summary>
    ''' MealPlannerPanel: entries added and removed with their undo commands; an undone removal
    ''' gets the entry's own row back under its ID, and FindByDateRange orders it by SortOrder.
    ''' </summary>
    <Fact>
    Public Sub MealPlannerEntriesByDateRangeDeleteAndUndo()
        Dim id = AddRecipe(New Recipe With {.Name = "Pasta"})
        Dim other = AddRecipe(New Recipe With {.Name = "Salad"})
        Dim entries As New List(Of CalendarRecipe)
        ' Two entries share the first day with SortOrder 1 and 2, one falls on the last day of the
        ' week searched and one falls after it.
        For Each entry In {Tuple.Create(id, "2024/05/06", 1), Tuple.Create(other, "2024/05/06", 2),
                           Tuple.Create(id, "2024/05/12", 1), Tuple.Create(id, "2024/05/13", 1)}
            Dim cr As New CalendarRecipe With {.RecipeID = entry.Item1, .CalendarDate = entry.Item2, .SortOrder = entry.Item3}
            cr.Insert()
            ' The third argument is what a redo does and the fourth what an undo does. For an add,
            ' undo removes the entry and redo re-inserts it.
            _undo.AddEditCommand(New EditCommand(cr, "Add Recipe to Calendar", AddressOf ReAddEntry, AddressOf RemoveEntry))
            entries.Add(cr)
        Next

        Dim first = entries(0)
        Dim firstID = first.CalendarRecipeID
        CalendarRecipe.Delete(first.CalendarRecipeID)
        ' For a removal the two are swapped: undo re-inserts the entry and redo deletes it again.
        _undo.AddEditCommand(New EditCommand(first, "Remove Recipe from Calendar", AddressOf RemoveEntry, AddressOf ReAddEntry))
        ' Both ends of the range are included: the sixth and twelfth are found, the thirteenth is
        ' not, and days without entries have no key.
        Dim week = CalendarRecipe.FindByDateRange("2024/05/06", "2024/05/12")
        Assert.Equal({"2024/05/06", "2024/05/12"}, week.Keys.OrderBy(Function(k) k))
        Assert.Equal({other}, week("2024/05/06").Select(Function(e) e.RecipeID))

        ' Undo re-inserts the entry under its old ID. Ordering by SortOrder then puts id (1)
        ' before other (2).
        _undo.Undo()
        Assert.Equal(firstID, first.CalendarRecipeID)
        week = CalendarRecipe.FindByDateRange("2024/05/06", "2024/05/12")
        Assert.Equal({id, other}, week("2024/05/06").Select(Function(e) e.RecipeID))
        Assert.Equal({first.CalendarRecipeID, entries(1).CalendarRecipeID}, week("2024/05/06").Select(Function(e) e.CalendarRecipeID))
        Assert.Equal("2024/05/12", week("2024/05/12").Single().CalendarDate)
        ' The day lists are the panel's to change.
        week("2024/05/12").Add(first)
        ' FindByRecipeID gives only the recipe's live entry IDs: the restored first entry and the
        ' two later ones.
        Assert.Equal({firstID, entries(2).CalendarRecipeID, entries(3).CalendarRecipeID}, CalendarRecipe.FindByRecipeID(id))

        ' Undoing the last two adds deletes them; an undelete brings one back under its ID.
        _undo.Undo()
        _undo.Undo()
        Assert.Equal({firstID}, CalendarRecipe.FindByRecipeID(id))
        ' The delete was soft, so Undelete brings entries(3) back under its ID. It falls outside
        ' the range, and entries(2) stays deleted, so the week has only the first day.
        CalendarRecipe.Undelete(entries(3).CalendarRecipeID)
        Assert.Equal({firstID, entries(3).CalendarRecipeID}, CalendarRecipe.FindByRecipeID(id))
        Assert.Equal({"2024/05/06"}, CalendarRecipe.FindByDateRange("2024/05/06", "2024/05/12").Keys)
    End Sub

    ''' <summary>
    ''' A recipe added to the planner and then deleted, with undo and redo of both: the entry keeps
    ''' its ID, the redone delete leaves no live entry, and a week reloaded by FindByDateRange
    ''' still finds the entry that undo holds.
    ''' </summary>
    <Fact>
    Public Sub MealPlannerEntryOfADeletedRecipeKeepsItsIDThroughUndoAndRedo()
        Dim id = AddRecipe(New Recipe With {.Name = "Pasta"})
        Dim cr As New CalendarRecipe With {.RecipeID = id, .CalendarDate = "2024/05/06", .SortOrder = 1}
        cr.Insert()
        Dim entryID = cr.CalendarRecipeID
        _undo.AddEditCommand(New EditCommand(cr, "Add Recipe to Calendar", AddressOf ReAddEntry, AddressOf RemoveEntry))
        ' The list that FindByDateRange returns holds cr or an entry equal to it. Removing it from
        ' that list leaves the stored entry in place for the delete command to find.
        Assert.True(CalendarRecipe.FindByDateRange("2024/05/06", "2024/05/12")("2024/05/06").Remove(cr))

        ' MainWindow's delete of the recipe.
        Dim commands As New List(Of IRecipeEditCommand) From {
            New DeleteCalendarRecipesEditCommand(id, CalendarRecipe.FindByRecipeID(id)), New DeleteRecipeEditCommand(id)}
        Dim transCommand As New TransactionalRecipeEditCommand(Common.LibraryDatabase, New MultiRecipeEditCommand(commands, "Delete Pasta"))
        transCommand.Execute()
        _undo.AddEditCommand(transCommand)

        ' Undo reverts the recipe delete and then the add of the entry. Redo then re-inserts the
        ' entry, still under entryID.
        _undo.Undo()
        _undo.Undo()
        _undo.Redo()
        Assert.Equal({entryID}, CalendarRecipe.FindByRecipeID(id))
        ' The second redo deletes the recipe and its entry again. The object keeps its ID, and no
        ' live entry or day key remains.
        _undo.Redo()
        Assert.Equal(entryID, cr.CalendarRecipeID)
        Assert.Empty(CalendarRecipe.FindByRecipeID(id))
        Assert.Empty(CalendarRecipe.FindByDateRange("2024/05/06", "2024/05/12"))
    End Sub

    ''' <summary>
    ''' A command that fails inside TransactionalEditCommand leaves the database as it was; the
    ''' caches reloaded as EditTagsWindow does then show nothing of it, and the next transaction
    ''' works.
    ''' </summary>
    <Fact>
    Public Sub FailingCommandInsideTransactionalEditCommandRollsBack()
        Dim existing = AddTag("Existing")
        ' Executing this command converts "x" to Integer, which throws InvalidCastException after
        ' the three earlier commands have already run.
        Dim failing As New EditCommand(Nothing, "Fail", Function(o) CObj(CInt("x")), Function(o) o)
        Dim commands As New MultiEditCommand(New IEditCommand() {
            New AddRecipeEditCommand(New Recipe With {.Name = "Lost"}),
            New AddTagsEditCommand({New EditTagItem(0, "Lost", 0)}),
            New RenameTagsEditCommand({New EditTagItem(existing, "Renamed", 0)}),
            failing}, "Edit")
        Dim transactionCommand As New TransactionalEditCommand(Common.LibraryDatabase, commands)
        ' The exception escapes Execute, and the transaction rolls back the recipe, the added tag
        ' and the rename.
        Assert.Throws(Of InvalidCastException)(Sub() transactionCommand.Execute())

        ' The caches, which the commands had updated in place, are refilled from the rolled-back
        ' database.
        Reload()
        Assert.Empty(Recipe.RecipeIDs)
        ' Only the original tag remains, under its lower-cased name; neither Lost nor Renamed
        ' appears.
        Assert.Equal({"existing"}, Tag.Lookup.Keys)
        ' The recipe's full-text row was rolled back with it.
        Assert.Equal(0L, Common.LibraryDatabase.ExecuteScalar("SELECT COUNT(*) FROM RecipeFullText"))

        ' The same database accepts and commits a new transaction after the rollback.
        Dim retry As New TransactionalRecipeEditCommand(Common.LibraryDatabase, New AddRecipeEditCommand(New Recipe With {.Name = "Kept"}))
        retry.Execute()
        Reload()
        Assert.Equal(IDs(retry.RecipeID), Recipe.RecipeIDs)
    End Sub

    ''' <summary>
    ''' A version 1 library (no Version table) opens as it is and reports 1; the statements of
    ''' Initializer's upgrade (a reader left open while rows are inserted with reused parameters,
    ''' VACUUM after the commit) then run on the wrapper, and the version reads 2.
    ''' </summary>
    <Fact>
    Public Sub LibraryWithoutVersionTableIsVersionOneAndUpgrades()
        ' Closes the library opened by the constructor so that a different folder can be opened.
        Common.Close()
        Dim v1Folder = Path.Combine(_folder, "v1")
        Directory.CreateDirectory(v1Folder)
        ' A plain SQLiteConnection writes an old-layout file: no Version table, times and servings
        ' stored as text, and Categories as a blob.
        Using connection As New SQLiteConnection("Data Source=" & Path.Combine(v1Folder, "Library.db"))
            connection.Open()
            Using cmd As New SQLiteCommand("CREATE TABLE Recipe (RecipeID INTEGER PRIMARY KEY, Name TEXT, PreparationTime TEXT, Servings TEXT, Deleted TEXT, Categories BLOB); " &
                                           "INSERT INTO Recipe VALUES (7, 'Old', '1:30', ' 4 Servings', 'False', X'0C000000');", connection)
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' Initialize opens the file without changing it, and GetVersion reports 1 because there is
        ' no Version table. It also creates the Thumbnails\Temp and Photos folders.
        Common.Initialize(v1Folder)
        Assert.Equal(1, Common.GetVersion())
        Assert.True(Directory.Exists(Path.Combine(v1Folder, "Thumbnails", "Temp")))
        Assert.True(Directory.Exists(Path.Combine(v1Folder, "Photos")))

        Dim db = Common.LibraryDatabase
        ' All of the upgrade's statements run in one transaction on the wrapper's connection.
        db.BeginTransaction()
        db.ExecuteNonQuery("ALTER TABLE Recipe RENAME TO RecipeOld")
        db.ExecuteNonQuery("CREATE TABLE Recipe (RecipeID INTEGER PRIMARY KEY, Name TEXT, PreparationTime INTEGER, Categories BLOB)")
        ' The parameter objects are created once and reused for every row; each row overwrites
        ' their values before its insert.
        Dim parameters As New List(Of SQLiteParameter) From {New SQLiteParameter("@RecipeID"), New SQLiteParameter("@Time"), New SQLiteParameter("@Categories")}
        ' The reader on RecipeOld stays open while the same wrapper inserts into the new Recipe
        ' table.
        Using cmd = db.GetSqliteCommand("SELECT RecipeID, PreparationTime, Categories FROM RecipeOld")
            Using rdr = cmd.ExecuteReader
                While rdr.Read
                    Dim minutes As Integer
                    parameters(0).Value = rdr.GetInt32(0)
                    ' TryParseTime turns text into minutes, for example "1:30" into 90 (checked
                    ' below). Text that fails to parse is stored as NULL.
                    parameters(1).Value = If(Time.TryParseTime(rdr.GetString(1), minutes), CObj(minutes), DBNull.Value)
                    ' Calling GetBytes with a null buffer returns the blob's length, which sizes
                    ' the array; the second call then fills it.
                    Dim buffer = New Byte(CInt(rdr.GetBytes(2, 0, Nothing, 0, 0)) - 1) {}
                    rdr.GetBytes(2, 0, buffer, 0, buffer.Length)
                    parameters(2).Value = buffer
                    db.ExecuteNonQuery("INSERT INTO Recipe (RecipeID, Name, PreparationTime, Categories) VALUES (@RecipeID, 'Old', @Time, @Categories)", parameters)
                End While
            End Using
        End Using
        db.ExecuteNonQuery("DROP TABLE RecipeOld")
        db.ExecuteNonQuery("CREATE TABLE Version (VersionNumber INTEGER NOT NULL)")
        db.ExecuteNonQuery("INSERT INTO Version (VersionNumber) VALUES (2)")
        ' The commit comes before VACUUM because SQLite refuses to VACUUM inside a transaction.
        db.CommitTransaction()
        db.ExecuteNonQuery("VACUUM")

        Assert.Equal(2, Common.GetVersion())
        ' The converted time is read back as an INTEGER, which the wrapper returns as a Long.
        Assert.Equal(90L, db.ExecuteScalar("SELECT PreparationTime FROM Recipe WHERE RecipeID = 7"))
        ' The blob is copied byte for byte.
        Assert.Equal(New Byte() {12, 0, 0, 0}, DirectCast(db.ExecuteScalar("SELECT Categories FROM Recipe"), Byte()))
        ' Reopens the test's own folder so that Dispose closes that library as in every other
        ' test, and then deletes the folder with v1 inside it.
        Common.Close()
        Common.Initialize(_folder)
    End Sub

End Class
