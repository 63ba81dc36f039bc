Namespace Library

    ''' <summary>
    ''' One recipe: a row in Recipe plus its texts in RecipeFullText (docid = RecipeID). The Shared
    ''' collections are the in-memory read model, filled by Initialize and kept current by every
    ''' method that changes the library. A soft-deleted recipe keeps every link except its place in
    ''' RecipeIDs, so Undelete only has to move it back; CommitDeletes purges it.
    ''' </summary>
    Public Class Recipe

#Region " Instance Data "

        ''' <summary>
        ''' 0 for a recipe not yet in the library; Insert sets it.
        ''' </summary>
        Public Property RecipeID As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property Ingredients As String
        Public Property Directions As String
        Public Property Variations As String
        Public Property Notes As String
        ''' <summary>
        ''' "" for a recipe in no cookbook.
        ''' </summary>
        Public Property Cookbook As String
        Public Property Website As String
        Public Property WebAddress As String
        Public Property Source As String
        Public Property Author As String
        Public Property Yield As String
        Public Property Servings As Integer?
        ''' <summary>
        ''' Times are in minutes; Nothing when unknown.
        ''' </summary>
        Public Property PreparationTime As Integer?
        Public Property CookingTime As Integer?
        Public Property InactiveTime As Integer?
        Public Property TotalTime As Integer?
        Public Property TrySoon As Boolean
        Public Property Favorite As Boolean
        Public Property Prepared As Boolean

#End Region

#Region " Caches "

        Private Shared ReadOnly _recipeIDs As New HashSet(Of Integer)
        Private Shared ReadOnly _deletedIDs As New HashSet(Of Integer)
        Private Shared ReadOnly _favoriteIDs As New HashSet(Of Integer)
        Private Shared ReadOnly _trySoonIDs As New HashSet(Of Integer)
        Private Shared ReadOnly _preparedIDs As New HashSet(Of Integer)
        Private Shared ReadOnly _recipeNames As New Dictionary(Of Integer, String)
        Private Shared ReadOnly _recipeCategories As New Dictionary(Of Integer, HashSet(Of Integer))
        Private Shared ReadOnly _recipeTags As New Dictionary(Of Integer, HashSet(Of Integer))
        Private Shared ReadOnly _categoryRecipes As New Dictionary(Of Integer, HashSet(Of Integer))
        Private Shared ReadOnly _tagRecipes As New Dictionary(Of Integer, HashSet(Of Integer))
        Private Shared ReadOnly _cookbookRecipes As New Dictionary(Of String, HashSet(Of Integer))
        Private Shared ReadOnly _recipePhotoCount As New Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' The recipes not deleted. Callers copy the set before filtering it.
        ''' </summary>
        Public Shared ReadOnly Property RecipeIDs As HashSet(Of Integer)
            Get
                Return _recipeIDs
            End Get
        End Property

        ''' <summary>
        ''' Soft-deleted recipes, not yet purged by CommitDeletes.
        ''' </summary>
        Public Shared ReadOnly Property DeletedIDs As HashSet(Of Integer)
            Get
                Return _deletedIDs
            End Get
        End Property

        Public Shared ReadOnly Property FavoriteIDs As HashSet(Of Integer)
            Get
                Return _favoriteIDs
            End Get
        End Property

        Public Shared ReadOnly Property TrySoonIDs As HashSet(Of Integer)
            Get
                Return _trySoonIDs
            End Get
        End Property

        Public Shared ReadOnly Property PreparedIDs As HashSet(Of Integer)
            Get
                Return _preparedIDs
            End Get
        End Property

        ''' <summary>
        ''' RecipeID to name, deleted recipes included.
        ''' </summary>
        Public Shared ReadOnly Property RecipeNames As Dictionary(Of Integer, String)
            Get
                Return _recipeNames
            End Get
        End Property

        ''' <summary>
        ''' RecipeID to its lexicon CategoryIDs; every recipe has an entry.
        ''' </summary>
        Public Shared ReadOnly Property RecipeCategories As Dictionary(Of Integer, HashSet(Of Integer))
            Get
                Return _recipeCategories
            End Get
        End Property

        ''' <summary>
        ''' RecipeID to its TagIDs; every recipe has an entry. Deleting a tag leaves these alone.
        ''' </summary>
        Public Shared ReadOnly Property RecipeTags As Dictionary(Of Integer, HashSet(Of Integer))
            Get
                Return _recipeTags
            End Get
        End Property

        ''' <summary>
        ''' CategoryID to the recipes filed directly under it; every lexicon category has an entry.
        ''' </summary>
        Public Shared ReadOnly Property CategoryRecipes As Dictionary(Of Integer, HashSet(Of Integer))
            Get
                Return _categoryRecipes
            End Get
        End Property

        ''' <summary>
        ''' TagID to the recipes holding it, deleted recipes included; every existing tag has an
        ''' entry (Tag.Insert adds it, Tag.Delete removes it).
        ''' </summary>
        Public Shared ReadOnly Property TagRecipes As Dictionary(Of Integer, HashSet(Of Integer))
            Get
                Return _tagRecipes
            End Get
        End Property

        ''' <summary>
        ''' Cookbook name to its recipes; key "" holds the recipes in no cookbook. A name whose
        ''' last recipe leaves it is dropped.
        ''' </summary>
        Public Shared ReadOnly Property CookbookRecipes As Dictionary(Of String, HashSet(Of Integer))
            Get
                Return _cookbookRecipes
            End Get
        End Property

        ''' <summary>
        ''' RecipeID to its number of photos not deleted; only recipes with a photo have a key.
        ''' </summary>
        Public Shared ReadOnly Property RecipePhotoCount As Dictionary(Of Integer, Integer)
            Get
                Return _recipePhotoCount
            End Get
        End Property

#End Region

#Region " Instance Methods "

        Public Function Clone() As Recipe
            Return DirectCast(Me.MemberwiseClone(), Recipe)
        End Function

        ''' <summary>
        ''' Adds the recipe, not deleted and with no categories or tags, and sets RecipeID.
        ''' </summary>
        Public Sub Insert()
            InTransaction(Common.LibraryDatabase,
                Sub()
                    Execute("INSERT INTO Recipe (Name, WebAddress, PreparationTime, CookingTime, InactiveTime, TotalTime, Servings, Yield, Favorite, TrySoon, Prepared, Deleted, Categories, Tags) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, 'False', NULL, NULL)",
                            If(Me.Name, ""), If(Me.WebAddress, ""), Me.PreparationTime, Me.CookingTime, Me.InactiveTime, Me.TotalTime,
                            Me.Servings, If(Me.Yield, ""), Me.Favorite.ToString(), Me.TrySoon.ToString(), Me.Prepared.ToString())
                    Me.RecipeID = LastInsertID()
                    Execute("INSERT INTO RecipeFullText (docid, Name, Description, Ingredients, Directions, Variations, Notes, Cookbook, Website, Source, Author) " &
                            "VALUES (@p10, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", GetTextValues())
                End Sub)

            _recipeIDs.Add(Me.RecipeID)
            _recipeNames(Me.RecipeID) = If(Me.Name, "")
            _recipeCategories(Me.RecipeID) = New HashSet(Of Integer)
            _recipeTags(Me.RecipeID) = New HashSet(Of Integer)
            AddToCookbook(Me.RecipeID, Me.Cookbook)
            If Me.Favorite Then _favoriteIDs.Add(Me.RecipeID)
            If Me.TrySoon Then _trySoonIDs.Add(Me.RecipeID)
            If Me.Prepared Then _preparedIDs.Add(Me.RecipeID)
        End Sub

        ''' <summary>
        ''' Writes the texts, times, servings, yield and web address of this object over the stored
        ''' recipe. Flags, categories, tags and the deleted state keep their own methods.
        ''' </summary>
        Public Sub Update()
            InTransaction(Common.LibraryDatabase,
                Sub()
                    Execute("UPDATE Recipe SET Name = @p0, WebAddress = @p1, PreparationTime = @p2, CookingTime = @p3, InactiveTime = @p4, " &
                            "TotalTime = @p5, Servings = @p6, Yield = @p7 WHERE RecipeID = @p8",
                            If(Me.Name, ""), If(Me.WebAddress, ""), Me.PreparationTime, Me.CookingTime, Me.InactiveTime, Me.TotalTime,
                            Me.Servings, If(Me.Yield, ""), Me.RecipeID)
                    Execute("UPDATE RecipeFullText SET Name = @p0, Description = @p1, Ingredients = @p2, Directions = @p3, Variations = @p4, " &
                            "Notes = @p5, Cookbook = @p6, Website = @p7, Source = @p8, Author = @p9 WHERE docid = @p10", GetTextValues())
                End Sub)

            _recipeNames(Me.RecipeID) = If(Me.Name, "")
            RemoveFromCookbooks(Me.RecipeID)
            AddToCookbook(Me.RecipeID, Me.Cookbook)
        End Sub

        Public Sub UpdateCategoryIDs(ByVal categoryIDs As HashSet(Of Integer))
            UpdateCategoryIDs(Me.RecipeID, categoryIDs)
        End Sub

        Public Sub UpdateTagIDs(ByVal tagIDs As HashSet(Of Integer))
            UpdateTagIDs(Me.RecipeID, tagIDs)
        End Sub

        ''' <summary>
        ''' The ten texts for @p0 to @p9 in RecipeFullText column order, and RecipeID for @p10.
        ''' </summary>
        Private Function GetTextValues() As Object()
            Return {If(Me.Name, ""), If(Me.Description, ""), If(Me.Ingredients, ""), If(Me.Directions, ""), If(Me.Variations, ""),
                    If(Me.Notes, ""), If(Me.Cookbook, ""), If(Me.Website, ""), If(Me.Source, ""), If(Me.Author, ""), Me.RecipeID}
        End Function

#End Region

#Region " Shared Methods "

        ''' <summary>
        ''' Rebuilds every cache from the library. Category and Tag must be loaded first, since
        ''' CategoryRecipes and TagRecipes get an entry for each of their IDs.
        ''' </summary>
        Public Shared Sub Initialize()
            For Each s In {_recipeIDs, _deletedIDs, _favoriteIDs, _trySoonIDs, _preparedIDs}
                s.Clear()
            Next
            For Each d In {_recipeCategories, _recipeTags, _categoryRecipes, _tagRecipes}
                d.Clear()
            Next
            _recipeNames.Clear()
            _cookbookRecipes.Clear()
            _recipePhotoCount.Clear()

            For Each categoryID As Integer In Lexicon.Category.Categories.Keys
                _categoryRecipes.Add(categoryID, New HashSet(Of Integer))
            Next
            For Each tagID As Integer In Tag.Tags.Keys
                _tagRecipes.Add(tagID, New HashSet(Of Integer))
            Next

            Dim db = Common.LibraryDatabase
            Using cmd = db.GetSqliteCommand("SELECT RecipeID, Name, Favorite, TrySoon, Prepared, Deleted, Categories, Tags FROM Recipe")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim recipeID = rdr.GetInt32(0)
                        _recipeNames.Add(recipeID, rdr.GetString(1))
                        If IsTrue(rdr.GetValue(2)) Then _favoriteIDs.Add(recipeID)
                        If IsTrue(rdr.GetValue(3)) Then _trySoonIDs.Add(recipeID)
                        If IsTrue(rdr.GetValue(4)) Then _preparedIDs.Add(recipeID)
                        If IsTrue(rdr.GetValue(5)) Then
                            _deletedIDs.Add(recipeID)
                        Else
                            _recipeIDs.Add(recipeID)
                        End If
                        _recipeCategories.Add(recipeID, New HashSet(Of Integer))
                        _recipeTags.Add(recipeID, New HashSet(Of Integer))
                        SetLinks(recipeID, FromBlob(rdr.GetValue(6)), _recipeCategories, _categoryRecipes)
                        SetLinks(recipeID, FromBlob(rdr.GetValue(7)), _recipeTags, _tagRecipes)
                    End While
                End Using
            End Using

            Dim cookbooks As New Dictionary(Of Integer, String)
            Using cmd = db.GetSqliteCommand("SELECT docid, Cookbook FROM RecipeFullText")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        cookbooks(rdr.GetInt32(0)) = If(rdr.IsDBNull(1), "", rdr.GetString(1))
                    End While
                End Using
            End Using
            For Each recipeID As Integer In _recipeNames.Keys
                Dim cookbook As String = Nothing
                cookbooks.TryGetValue(recipeID, cookbook)
                AddToCookbook(recipeID, cookbook)
            Next

            Using cmd = db.GetSqliteCommand("SELECT RecipeID, COUNT(*) FROM RecipePhoto WHERE Deleted = 'False' GROUP BY RecipeID")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        _recipePhotoCount.Add(rdr.GetInt32(0), rdr.GetInt32(1))
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Loads the whole recipe, deleted or not; Nothing when no recipe has the ID.
        ''' </summary>
        Public Shared Function FindByRecipeID(ByVal recipeID As Integer) As Recipe
            Using cmd = Common.LibraryDatabase.GetSqliteCommand(
                    "SELECT r.RecipeID, r.Name, r.WebAddress, r.PreparationTime, r.CookingTime, r.InactiveTime, r.TotalTime, r.Servings, r.Yield, " &
                    "r.Favorite, r.TrySoon, r.Prepared, f.Description, f.Ingredients, f.Directions, f.Variations, f.Notes, f.Cookbook, f.Website, " &
                    "f.Source, f.Author FROM Recipe r LEFT JOIN RecipeFullText f ON f.docid = r.RecipeID WHERE r.RecipeID = @p0", recipeID)
                Using rdr = cmd.ExecuteReader()
                    If Not rdr.Read() Then Return Nothing
                    Return New Recipe With {
                        .RecipeID = rdr.GetInt32(0),
                        .Name = rdr.GetString(1),
                        .WebAddress = rdr.GetString(2),
                        .PreparationTime = GetInteger(rdr, 3),
                        .CookingTime = GetInteger(rdr, 4),
                        .InactiveTime = GetInteger(rdr, 5),
                        .TotalTime = GetInteger(rdr, 6),
                        .Servings = GetInteger(rdr, 7),
                        .Yield = rdr.GetString(8),
                        .Favorite = IsTrue(rdr.GetValue(9)),
                        .TrySoon = IsTrue(rdr.GetValue(10)),
                        .Prepared = IsTrue(rdr.GetValue(11)),
                        .Description = GetText(rdr, 12),
                        .Ingredients = GetText(rdr, 13),
                        .Directions = GetText(rdr, 14),
                        .Variations = GetText(rdr, 15),
                        .Notes = GetText(rdr, 16),
                        .Cookbook = GetText(rdr, 17),
                        .Website = GetText(rdr, 18),
                        .Source = GetText(rdr, 19),
                        .Author = GetText(rdr, 20)}
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Soft delete: the row and every link stay, so Undelete can restore the recipe.
        ''' </summary>
        Public Shared Sub Delete(ByVal recipeID As Integer)
            Execute("UPDATE Recipe SET Deleted = 'True' WHERE RecipeID = @p0", recipeID)
            _recipeIDs.Remove(recipeID)
            _deletedIDs.Add(recipeID)
        End Sub

        Public Shared Sub Undelete(ByVal recipeID As Integer)
            Execute("UPDATE Recipe SET Deleted = 'False' WHERE RecipeID = @p0", recipeID)
            _deletedIDs.Remove(recipeID)
            _recipeIDs.Add(recipeID)
        End Sub

        ''' <summary>
        ''' Removes the deleted recipes for good: their rows, their thumbnails and every cache
        ''' entry. Their photos and planner entries are left to the callers' own CommitDeletes.
        ''' </summary>
        Public Shared Sub CommitDeletes()
            Dim recipeIDs As New HashSet(Of Integer)(_deletedIDs)
            InTransaction(Common.LibraryDatabase,
                Sub()
                    Execute("DELETE FROM RecipeFullText WHERE docid IN (SELECT RecipeID FROM Recipe WHERE Deleted = 'True')")
                    Execute("DELETE FROM Recipe WHERE Deleted = 'True'")
                End Sub)
            For Each recipeID As Integer In recipeIDs
                Dim thumbnailPath = Path.Combine(Common.LibraryFolderPath, "Thumbnails", recipeID & ".jpg")
                If File.Exists(thumbnailPath) Then File.Delete(thumbnailPath)
            Next
            RemoveFromCaches(recipeIDs)
        End Sub

        ''' <summary>
        ''' Forgets recipes whose rows a rolled-back transaction has already removed (a cancelled
        ''' import): they leave every cache, the database is not touched.
        ''' </summary>
        Public Shared Sub Cleanup(ByVal recipeIDs As HashSet(Of Integer))
            RemoveFromCaches(recipeIDs)
        End Sub

        ''' <summary>
        ''' Replaces the recipe's categories with a copy of the set.
        ''' </summary>
        Public Shared Sub UpdateCategoryIDs(ByVal recipeID As Integer, ByVal categoryIDs As HashSet(Of Integer))
            Execute("UPDATE Recipe SET Categories = @p0 WHERE RecipeID = @p1", ToBlob(categoryIDs), recipeID)
            SetLinks(recipeID, categoryIDs, _recipeCategories, _categoryRecipes)
        End Sub

        ''' <summary>
        ''' Replaces the recipe's tags with a copy of the set.
        ''' </summary>
        Public Shared Sub UpdateTagIDs(ByVal recipeID As Integer, ByVal tagIDs As HashSet(Of Integer))
            Execute("UPDATE Recipe SET Tags = @p0 WHERE RecipeID = @p1", ToBlob(tagIDs), recipeID)
            SetLinks(recipeID, tagIDs, _recipeTags, _tagRecipes)
        End Sub

        Public Shared Sub UpdateFavorite(ByVal recipeID As Integer, ByVal value As Boolean)
            UpdateFlag("Favorite", _favoriteIDs, recipeID, value)
        End Sub

        Public Shared Sub UpdateTrySoon(ByVal recipeID As Integer, ByVal value As Boolean)
            UpdateFlag("TrySoon", _trySoonIDs, recipeID, value)
        End Sub

        Public Shared Sub UpdatePrepared(ByVal recipeID As Integer, ByVal value As Boolean)
            UpdateFlag("Prepared", _preparedIDs, recipeID, value)
        End Sub

        ''' <summary>
        ''' Recipes whose field contains every word of value, case-insensitively. Field is one of
        ''' the RecipeFullText columns, or "RecipeFullText" for all of them. Deleted recipes may be
        ''' among the result, which is a new set.
        ''' </summary>
        Public Shared Function FindRecipeIDsByFullTextSearch(ByVal field As String, ByVal value As String) As HashSet(Of Integer)
            If Not FullTextFields.Contains(field) Then Throw New ArgumentException("Unknown full-text field: " & field, "field")
            ' Each word is quoted, so the user's text can form no full-text operator or column name.
            ' FTS4 has no escape for a quote, so a quote separates words as a space does.
            Dim words = value.Split(New Char() {" "c, """"c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim query = String.Join(" ", words.Select(Function(w) """" & w & """"))
            If query.Length = 0 Then Return New HashSet(Of Integer)
            Return FindRecipeIDs("SELECT docid FROM RecipeFullText WHERE " & field & " MATCH @p0", query)
        End Function

        ''' <summary>
        ''' Recipes whose column (Servings or one of the times) stands in the relation to value.
        ''' A missing value stands for NULL: "=" finds the recipes without the column, "&lt;&gt;"
        ''' those with it, and the other relations find none.
        ''' </summary>
        Public Shared Function FindRecipeIDsWhere(ByVal column As String, ByVal relation As String, ByVal value As Integer?) As HashSet(Of Integer)
            If Not WhereColumns.Contains(column) Then Throw New ArgumentException("Unknown column: " & column, "column")
            If Not WhereRelations.Contains(relation) Then Throw New ArgumentException("Unknown relation: " & relation, "relation")
            Dim condition = column & " " & relation & " @p0"
            If Not value.HasValue AndAlso relation = "=" Then condition = column & " IS NULL"
            If Not value.HasValue AndAlso relation = "<>" Then condition = column & " IS NOT NULL"
            Return FindRecipeIDs("SELECT RecipeID FROM Recipe WHERE " & condition, value)
        End Function

#End Region

#Region " Helpers "

        Private Shared ReadOnly FullTextFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "RecipeFullText", "Name", "Description", "Ingredients", "Directions", "Variations", "Notes", "Cookbook", "Website", "Source", "Author"}
        Private Shared ReadOnly WhereColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Servings", "PreparationTime", "CookingTime", "InactiveTime", "TotalTime"}
        Private Shared ReadOnly WhereRelations As New HashSet(Of String) From {"<=", ">=", "<", ">", "=", "<>"}

        Private Shared Function FindRecipeIDs(ByVal sql As String, ByVal value As Object) As HashSet(Of Integer)
            Dim result As New HashSet(Of Integer)
            Using cmd = Common.LibraryDatabase.GetSqliteCommand(sql, value)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        result.Add(rdr.GetInt32(0))
                    End While
                End Using
            End Using
            Return result
        End Function

        Private Shared Sub UpdateFlag(ByVal column As String, ByVal ids As HashSet(Of Integer), ByVal recipeID As Integer, ByVal value As Boolean)
            Execute("UPDATE Recipe SET " & column & " = @p0 WHERE RecipeID = @p1", value.ToString(), recipeID)
            If value Then
                ids.Add(recipeID)
            Else
                ids.Remove(recipeID)
            End If
        End Sub

        ''' <summary>
        ''' Gives the recipe a copy of ids in forward and moves it between the reverse sets. IDs
        ''' with no reverse entry (a category or tag that no longer exists) get none.
        ''' </summary>
        Private Shared Sub SetLinks(ByVal recipeID As Integer, ByVal ids As IEnumerable(Of Integer),
                                    ByVal forward As Dictionary(Of Integer, HashSet(Of Integer)),
                                    ByVal reverse As Dictionary(Of Integer, HashSet(Of Integer)))
            Dim recipes As HashSet(Of Integer) = Nothing
            For Each id In forward(recipeID)
                If reverse.TryGetValue(id, recipes) Then recipes.Remove(recipeID)
            Next
            forward(recipeID) = New HashSet(Of Integer)(ids)
            For Each id In ids
                If reverse.TryGetValue(id, recipes) Then recipes.Add(recipeID)
            Next
        End Sub

        Private Shared Sub AddToCookbook(ByVal recipeID As Integer, ByVal cookbook As String)
            cookbook = If(cookbook, "")
            If Not _cookbookRecipes.ContainsKey(cookbook) Then _cookbookRecipes.Add(cookbook, New HashSet(Of Integer))
            _cookbookRecipes(cookbook).Add(recipeID)
        End Sub

        Private Shared Sub RemoveFromCookbooks(ByVal recipeID As Integer)
            For Each cookbook As String In _cookbookRecipes.Keys.ToList()
                If _cookbookRecipes(cookbook).Remove(recipeID) AndAlso _cookbookRecipes(cookbook).Count = 0 Then
                    _cookbookRecipes.Remove(cookbook)
                End If
            Next
        End Sub

        Private Shared Sub RemoveFromCaches(ByVal recipeIDs As HashSet(Of Integer))
            For Each s In {_recipeIDs, _deletedIDs, _favoriteIDs, _trySoonIDs, _preparedIDs}
                s.ExceptWith(recipeIDs)
            Next
            For Each recipes In _categoryRecipes.Values.Concat(_tagRecipes.Values)
                recipes.ExceptWith(recipeIDs)
            Next
            For Each recipeID As Integer In recipeIDs
                _recipeNames.Remove(recipeID)
                _recipeCategories.Remove(recipeID)
                _recipeTags.Remove(recipeID)
                _recipePhotoCount.Remove(recipeID)
                RemoveFromCookbooks(recipeID)
            Next
        End Sub

        ''' <summary>
        ''' Stored booleans are 'True'/'False', as the SQL here compares them.
        ''' </summary>
        Private Shared Function IsTrue(ByVal value As Object) As Boolean
            Return "True".Equals(value)
        End Function

        Private Shared Function GetInteger(ByVal rdr As SQLiteDataReader, ByVal i As Integer) As Integer?
            If rdr.IsDBNull(i) Then Return Nothing
            Return rdr.GetInt32(i)
        End Function

        Private Shared Function GetText(ByVal rdr As SQLiteDataReader, ByVal i As Integer) As String
            If rdr.IsDBNull(i) Then Return ""
            Return rdr.GetString(i)
        End Function

        ''' <summary>
        ''' Packs the IDs as little-endian Int32s; an empty set is stored as NULL.
        ''' </summary>
        Private Shared Function ToBlob(ByVal ids As HashSet(Of Integer)) As Byte()
            If ids.Count = 0 Then Return Nothing
            Return ids.SelectMany(Function(id) BitConverter.GetBytes(id)).ToArray()
        End Function

        ''' <summary>
        ''' Unpacks a Categories or Tags value; NULL or empty gives no IDs.
        ''' </summary>
        Private Shared Function FromBlob(ByVal value As Object) As List(Of Integer)
            Dim ids As New List(Of Integer)
            Dim bytes = TryCast(value, Byte())
            If bytes IsNot Nothing Then
                For i = 0 To bytes.Length - 4 Step 4
                    ids.Add(BitConverter.ToInt32(bytes, i))
                Next
            End If
            Return ids
        End Function

#End Region

    End Class

End Namespace
