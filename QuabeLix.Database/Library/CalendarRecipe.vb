Namespace Library

    ''' <summary>
    ''' A meal planner entry: a recipe on a day. Deleting is soft until CommitDeletes.
    ''' </summary>
    Public Class CalendarRecipe

        Public Property CalendarRecipeID As Integer
        Public Property RecipeID As Integer
        ''' <summary>
        ''' The day as "yyyy/MM/dd".
        ''' </summary>
        Public Property CalendarDate As String
        ''' <summary>
        ''' Position within the day, ascending.
        ''' </summary>
        Public Property SortOrder As Integer

        ''' <summary>
        ''' Adds a new row and takes its new ID. An entry that has an ID gets its own row back
        ''' (soft-deleted until CommitDeletes), so its ID never changes.
        ''' </summary>
        Public Sub Insert()
            If Me.CalendarRecipeID > 0 Then
                Undelete(Me.CalendarRecipeID)
                Return
            End If
            Execute("INSERT INTO CalendarRecipe (RecipeID, CalendarDate, SortOrder, Deleted) VALUES (@p0, @p1, @p2, 'False')",
                    Me.RecipeID, Me.CalendarDate, Me.SortOrder)
            Me.CalendarRecipeID = LastInsertID()
        End Sub

        ''' <summary>
        ''' Entries with the same ID are equal, so an entry held by undo is found in day lists that
        ''' FindByDateRange rebuilt.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other = TryCast(obj, CalendarRecipe)
            Return other IsNot Nothing AndAlso other.CalendarRecipeID = Me.CalendarRecipeID
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.CalendarRecipeID.GetHashCode()
        End Function

        Public Shared Sub Delete(ByVal calendarRecipeID As Integer)
            Execute("UPDATE CalendarRecipe SET Deleted = 'True' WHERE CalendarRecipeID = @p0", calendarRecipeID)
        End Sub

        Public Shared Sub Undelete(ByVal calendarRecipeID As Integer)
            Execute("UPDATE CalendarRecipe SET Deleted = 'False' WHERE CalendarRecipeID = @p0", calendarRecipeID)
        End Sub

        Public Shared Sub CommitDeletes()
            Execute("DELETE FROM CalendarRecipe WHERE Deleted = 'True'")
        End Sub

        ''' <summary>
        ''' The IDs of the recipe's entries not deleted, as a list fixed at the time of the call.
        ''' </summary>
        Public Shared Function FindByRecipeID(ByVal recipeID As Integer) As List(Of Integer)
            Dim ids As New List(Of Integer)
            Using cmd = Common.LibraryDatabase.GetSqliteCommand("SELECT CalendarRecipeID FROM CalendarRecipe WHERE RecipeID = @p0 AND Deleted = 'False' ORDER BY CalendarRecipeID", recipeID)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        ids.Add(rdr.GetInt32(0))
                    End While
                End Using
            End Using
            Return ids
        End Function

        ''' <summary>
        ''' The entries not deleted from startDate to endDate inclusive ("yyyy/MM/dd"), keyed by
        ''' day; each list is in SortOrder and may be changed by the caller. Days without entries
        ''' have no key.
        ''' </summary>
        Public Shared Function FindByDateRange(ByVal startDate As String, ByVal endDate As String) As IDictionary(Of String, IList(Of CalendarRecipe))
            Dim days As New Dictionary(Of String, IList(Of CalendarRecipe))
            Using cmd = Common.LibraryDatabase.GetSqliteCommand("SELECT CalendarRecipeID, RecipeID, CalendarDate, SortOrder FROM CalendarRecipe " &
                                                                "WHERE CalendarDate >= @p0 AND CalendarDate <= @p1 AND Deleted = 'False' " &
                                                                "ORDER BY CalendarDate, SortOrder, CalendarRecipeID", startDate, endDate)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim entry As New CalendarRecipe With {.CalendarRecipeID = rdr.GetInt32(0), .RecipeID = rdr.GetInt32(1),
                                                              .CalendarDate = rdr.GetString(2), .SortOrder = rdr.GetInt32(3)}
                        If Not days.ContainsKey(entry.CalendarDate) Then days.Add(entry.CalendarDate, New List(Of CalendarRecipe))
                        days(entry.CalendarDate).Add(entry)
                    End While
                End Using
            End Using
            Return days
        End Function

    End Class

End Namespace
