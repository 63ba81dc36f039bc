Namespace Library

    ''' <summary>
    ''' A user category. Deleting is final (the table has no Deleted column); undo inserts the tag
    ''' again under its old ID.
    ''' </summary>
    Public Class Tag

        Private Shared ReadOnly _tags As New Dictionary(Of Integer, Tag)
        Private Shared ReadOnly _lookup As New Dictionary(Of String, Integer)

        Public Property TagID As Integer
        Public Property Name As String

        ''' <summary>
        ''' A new tag; Insert gives it an ID.
        ''' </summary>
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>
        ''' A tag to be inserted again under a known ID.
        ''' </summary>
        Public Sub New(ByVal tagID As Integer, ByVal name As String)
            Me.TagID = tagID
            Me.Name = name
        End Sub

        Public Shared ReadOnly Property Tags As Dictionary(Of Integer, Tag)
            Get
                Return _tags
            End Get
        End Property

        ''' <summary>
        ''' Lower-cased name to TagID.
        ''' </summary>
        Public Shared ReadOnly Property Lookup As Dictionary(Of String, Integer)
            Get
                Return _lookup
            End Get
        End Property

        ''' <summary>
        ''' Adds the tag under its TagID, or under a new one when TagID is 0, and gives it a
        ''' Recipe.TagRecipes entry holding the recipes that already carry the ID.
        ''' </summary>
        Public Sub Insert()
            If Me.TagID = 0 Then
                Execute("INSERT INTO Tag (Name) VALUES (@p0)", Me.Name)
            Else
                Execute("INSERT INTO Tag (TagID, Name) VALUES (@p0, @p1)", Me.TagID, Me.Name)
            End If
            Me.TagID = LastInsertID()
            _tags(Me.TagID) = Me
            _lookup(Me.Name.ToLower()) = Me.TagID
            Dim recipes As New HashSet(Of Integer)
            For Each kvp In Recipe.RecipeTags
                If kvp.Value.Contains(Me.TagID) Then recipes.Add(kvp.Key)
            Next
            Recipe.TagRecipes(Me.TagID) = recipes
        End Sub

        ''' <summary>
        ''' Renames the tag.
        ''' </summary>
        Public Sub Update(ByVal newName As String)
            Execute("UPDATE Tag SET Name = @p0 WHERE TagID = @p1", newName, Me.TagID)
            RemoveLookup(Me.Name, Me.TagID)
            Me.Name = newName
            _lookup(newName.ToLower()) = Me.TagID
        End Sub

        ''' <summary>
        ''' Deletes the tag for good. Recipes keep the ID in Recipe.RecipeTags; callers remove it
        ''' there when they want to.
        ''' </summary>
        Public Sub Delete()
            Execute("DELETE FROM Tag WHERE TagID = @p0", Me.TagID)
            Forget(Me.TagID)
        End Sub

        ''' <summary>
        ''' Loads Tags and Lookup from the library.
        ''' </summary>
        Public Shared Sub Initialize()
            _tags.Clear()
            _lookup.Clear()
            Using cmd = Common.LibraryDatabase.GetSqliteCommand("SELECT TagID, Name FROM Tag")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim t As New Tag(rdr.GetInt32(0), rdr.GetString(1))
                        _tags.Add(t.TagID, t)
                        _lookup(t.Name.ToLower()) = t.TagID
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Forgets tags whose rows a rolled-back transaction has already removed (a cancelled
        ''' import); the database is not touched.
        ''' </summary>
        Public Shared Sub Cleanup(ByVal tagIDs As HashSet(Of Integer))
            For Each tagID As Integer In tagIDs
                Forget(tagID)
            Next
        End Sub

        Private Shared Sub Forget(ByVal tagID As Integer)
            Dim t As Tag = Nothing
            If _tags.TryGetValue(tagID, t) Then
                RemoveLookup(t.Name, tagID)
                _tags.Remove(tagID)
            End If
            Recipe.TagRecipes.Remove(tagID)
        End Sub

        ''' <summary>
        ''' Removes the name's Lookup key only while it still points at this tag.
        ''' </summary>
        Private Shared Sub RemoveLookup(ByVal name As String, ByVal tagID As Integer)
            Dim id As Integer
            If _lookup.TryGetValue(name.ToLower(), id) AndAlso id = tagID Then _lookup.Remove(name.ToLower())
        End Sub

    End Class

End Namespace
