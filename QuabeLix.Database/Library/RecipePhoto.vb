Namespace Library

    ''' <summary>
    ''' One photo of a recipe; the file lies in the library's Photos folder. Deleting is soft until
    ''' CommitDeletes, so undo can restore the same row. Recipe.RecipePhotoCount counts the photos
    ''' not deleted.
    ''' </summary>
    Public Class RecipePhoto

        ''' <summary>
        ''' 0 for a photo not yet in the library; Insert sets it.
        ''' </summary>
        Public Property RecipePhotoID As Integer
        Public Property RecipeID As Integer
        ''' <summary>
        ''' The file's name in the Photos folder.
        ''' </summary>
        Public Property Filename As String
        ''' <summary>
        ''' 1-based; gaps are allowed.
        ''' </summary>
        Public Property SortOrder As Integer

        Public Sub Insert()
            Execute("INSERT INTO RecipePhoto (RecipeID, Filename, SortOrder, Deleted) VALUES (@p0, @p1, @p2, 'False')",
                    Me.RecipeID, Me.Filename, Me.SortOrder)
            Me.RecipePhotoID = LastInsertID()
            ChangeCount(Me.RecipeID, 1)
        End Sub

        Public Sub Update()
            Execute("UPDATE RecipePhoto SET RecipeID = @p0, Filename = @p1, SortOrder = @p2 WHERE RecipePhotoID = @p3",
                    Me.RecipeID, Me.Filename, Me.SortOrder, Me.RecipePhotoID)
        End Sub

        ''' <summary>
        ''' Soft delete; the file stays until CommitDeletes time.
        ''' </summary>
        Public Shared Sub Delete(ByVal recipePhotoID As Integer)
            SetDeleted(recipePhotoID, True)
        End Sub

        Public Shared Sub Undelete(ByVal recipePhotoID As Integer)
            SetDeleted(recipePhotoID, False)
        End Sub

        ''' <summary>
        ''' Removes the deleted rows; their files must be removed first (see FindAllDeleted).
        ''' </summary>
        Public Shared Sub CommitDeletes()
            Execute("DELETE FROM RecipePhoto WHERE Deleted = 'True'")
        End Sub

        ''' <summary>
        ''' The deleted photos, whose files are to be removed before CommitDeletes.
        ''' </summary>
        Public Shared Function FindAllDeleted() As List(Of RecipePhoto)
            Return Find("WHERE Deleted = 'True'")
        End Function

        ''' <summary>
        ''' Nothing when no photo has the ID.
        ''' </summary>
        Public Shared Function FindByRecipePhotoID(ByVal recipePhotoID As Integer) As RecipePhoto
            Return Find("WHERE RecipePhotoID = @p0", recipePhotoID).FirstOrDefault()
        End Function

        ''' <summary>
        ''' The recipe's photos not deleted, by SortOrder (ties by ID); the first is the main photo.
        ''' </summary>
        Public Shared Function FindAllByRecipeID(ByVal recipeID As Integer) As List(Of RecipePhoto)
            Return Find("WHERE RecipeID = @p0 AND Deleted = 'False' ORDER BY SortOrder, RecipePhotoID", recipeID)
        End Function

        Private Shared Function Find(ByVal condition As String, ByVal ParamArray values() As Object) As List(Of RecipePhoto)
            Dim photos As New List(Of RecipePhoto)
            Using cmd = Common.LibraryDatabase.GetSqliteCommand("SELECT RecipePhotoID, RecipeID, Filename, SortOrder FROM RecipePhoto " & condition, values)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        photos.Add(New RecipePhoto With {.RecipePhotoID = rdr.GetInt32(0), .RecipeID = rdr.GetInt32(1),
                                                         .Filename = rdr.GetString(2), .SortOrder = rdr.GetInt32(3)})
                    End While
                End Using
            End Using
            Return photos
        End Function

        ''' <summary>
        ''' Sets the flag and moves the recipe's photo count, when the flag really changes.
        ''' </summary>
        Private Shared Sub SetDeleted(ByVal recipePhotoID As Integer, ByVal deleted As Boolean)
            Dim recipeID = Common.LibraryDatabase.ExecuteScalar("SELECT RecipeID FROM RecipePhoto WHERE RecipePhotoID = @p0 AND Deleted = @p1",
                                                                recipePhotoID, (Not deleted).ToString())
            If recipeID Is Nothing Then Return
            Execute("UPDATE RecipePhoto SET Deleted = @p0 WHERE RecipePhotoID = @p1", deleted.ToString(), recipePhotoID)
            ChangeCount(CInt(recipeID), If(deleted, -1, 1))
        End Sub

        Private Shared Sub ChangeCount(ByVal recipeID As Integer, ByVal change As Integer)
            Dim count As Integer = 0
            Recipe.RecipePhotoCount.TryGetValue(recipeID, count)
            count += change
            If count > 0 Then
                Recipe.RecipePhotoCount(recipeID) = count
            Else
                Recipe.RecipePhotoCount.Remove(recipeID)
            End If
        End Sub

    End Class

End Namespace
