' Runs the application's startup loading on a BackgroundWorker thread and passes each step to
' listeners as a message and a percentage. Initialize creates the worker and starts DoWork. DoWork
' sets up shared application objects, settings, the lexicon database and the recipe library in a
' fixed order, and upgrades the library schema one version at a time before tags and recipes are
' loaded. Each step stores its text in _message before calling ReportProgress, and
' WorkerProgressChanged pairs that field with the percentage when it raises ProgressChanged.
' RunWorkerCompleted raises Completed only when DoWork ended without an exception.
Imports System.Drawing.Imaging
Imports System.IO
Imports QuabeLix.Database
Imports QuabeLix.Database.Lexicon
Imports QuabeLix.Utilities

Public Class Initializer

    Private _bw As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Holds the text of the current step, which DoWork writes on the worker thread; ReportProgress
    ''' carries only the percentage, so WorkerProgressChanged reads the text from here.
    ''' </summary>
    Private _message As String

    Public Event Completed()
    ''' <summary>
    ''' Raised from the worker's ProgressChanged, which BackgroundWorker raises on the thread that
    ''' started it when that thread has a synchronization context, such as the UI thread.
    ''' </summary>
    Public Event ProgressChanged(ByVal message As String, ByVal progressPercentage As Integer)


    ''' <summary>
    ''' Handlers are attached before RunWorkerAsync so that no event is missed; the call returns at
    ''' once and the loading runs on a thread-pool thread.
    ''' </summary>
    Public Sub Initialize()

        _bw = New System.ComponentModel.BackgroundWorker()
        ' Without this flag, each ReportProgress call in DoWork would throw an
        ' InvalidOperationException.
        _bw.WorkerReportsProgress = True

        AddHandler _bw.DoWork, AddressOf Me.DoWork
        AddHandler _bw.ProgressChanged, AddressOf Me.WorkerProgressChanged
        AddHandler _bw.RunWorkerCompleted, AddressOf Me.RunWorkerCompleted

        _bw.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Any exception thrown here stops the remaining steps and reaches RunWorkerCompleted as
    ''' e.Error.
    ''' </summary>
    Private Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim app = My.Application

        _message = "Initializing undo provider..."
        _bw.ReportProgress(0)
        app.GlobalUndoProvider = New UndoProvider

        _message = "Initializing thumbnail generator..."
        _bw.ReportProgress(0)
        ' Created before the library steps, because UpgradeLibraryToVersion3 saves thumbnails
        ' through My.Application.ThumbnailGenerator.
        app.ThumbnailGenerator = New GDIJpegSquareThumbnailGenerator(64, 90)

        _message = "Initializing settings..."
        _bw.ReportProgress(0)
        ' Settings get the application data folder path before the color scheme, style and user
        ' setting loads that follow.
        QuabeLix.Database.Settings.Common.Initialize(app.ApplicationDataFolderPath)

        _message = "Initializing color schemes..."
        _bw.ReportProgress(5)
        Settings.ColorScheme.Initialize()

        _message = "Initializing styles..."
        _bw.ReportProgress(10)
        Settings.Style.Initialize()

        _message = "Initializing user settings..."
        _bw.ReportProgress(15)
        Settings.UserSetting.Initialize()
        ' Runs after UserSetting.Initialize, so UserSettings already holds the stored keys and
        ' only missing defaults are added.
        InsertUserSettings()

        _message = "Initializing lexicon..."
        _bw.ReportProgress(20)
        QuabeLix.Database.Lexicon.Common.Initialize(app.ApplicationDataFolderPath)

        _message = "Initializing categories..."
        _bw.ReportProgress(25)
        ' Renames category 6 in the lexicon database on every startup, before Category.Initialize
        ' loads the categories, so the loaded list carries this name.
        QuabeLix.Database.Lexicon.Common.LexiconDatabase.ExecuteNonQuery("UPDATE Category SET Name = 'other category' WHERE CategoryID = 6")
        QuabeLix.Database.Lexicon.Category.Initialize()

        _message = "Initializing ingredients..."
        _bw.ReportProgress(30)
        QuabeLix.Database.Lexicon.IngredientName.LoadAll()

        ' No new message is set, so the ingredient text stays on screen while word positions load
        ' at 40 percent.
        _bw.ReportProgress(40)
        QuabeLix.Database.Lexicon.WordPosition.LoadAll()

        _message = "Initializing recipe library..."
        _bw.ReportProgress(50)
        QuabeLix.Database.Library.Common.Initialize(app.LibraryFolderPath)

        ' The version is read again before each upgrade. A library at version 1 becomes version 2
        ' here, and the next check then sees 2 and runs the thumbnail step, so an old library
        ' passes both upgrades in one startup and is at version 3 before tags load.
        If QuabeLix.Database.Library.Common.GetVersion() = 1 Then

            _message = "Upgrading recipe library..."
            _bw.ReportProgress(51)
            UpgradeLibraryToVersion2()

        End If

        If QuabeLix.Database.Library.Common.GetVersion() = 2 Then

            _message = "Creating photo thumbnails..."
            _bw.ReportProgress(51)
            UpgradeLibraryToVersion3()

        End If

        _message = "Initializing tags..."
        _bw.ReportProgress(55)
        QuabeLix.Database.Library.Tag.Initialize()

        _message = "Initializing recipes..."
        _bw.ReportProgress(60)
        QuabeLix.Database.Library.Recipe.Initialize()

        _message = "Cleaning up recipe library..."
        _bw.ReportProgress(95)
        ' Runs only after tags and recipes have been initialized.
        My.Application.CleanUp()

        _message = "Initializing ingredient parser..."
        _bw.ReportProgress(100)
        app.MyIngredientParser = New QuabeLix.Database.IngredientParser()

        ' Reports 100 a second time after the parser exists, with _message still naming the parser
        ' step.
        _bw.ReportProgress(100)

    End Sub

    ''' <summary>
    ''' Adds defaults for three user settings only when their keys are absent, so values that are
    ''' already stored are never overwritten.
    ''' </summary>
    Private Sub InsertUserSettings()

        If Not Settings.UserSetting.UserSettings.ContainsKey("DisplayTimeFormat") Then
            Dim userSetting = New Settings.UserSetting("DisplayTimeFormat")
            userSetting.TextValue = "Colon"
            userSetting.Insert()
        End If

        If Not Settings.UserSetting.UserSettings.ContainsKey("EditTimeFormat") Then
            Dim userSetting = New Settings.UserSetting("EditTimeFormat")
            userSetting.TextValue = "Colon"
            userSetting.Insert()
        End If

        If Not Settings.UserSetting.UserSettings.ContainsKey("RecipeListItemTemplate") Then
            Dim userSetting = New Settings.UserSetting("RecipeListItemTemplate")
            userSetting.TextValue = "ThumbnailCategoriesTemplate"
            userSetting.Insert()
        End If

    End Sub

    ''' <summary>
    ''' The rebuild runs inside one transaction. VACUUM comes after the commit because SQLite cannot
    ''' vacuum inside a transaction.
    ''' </summary>
    Private Sub UpgradeLibraryToVersion2()

        ' Convert time strings to integers and change serving strings to remove " serving" or " servings"
        ' Also normalize the time strings

        Library.Common.LibraryDatabase.BeginTransaction()

        ' The old table is renamed so that the new Recipe table, with integer time and serving
        ' columns, can take its name. Rows are then copied across and the old table is dropped
        ' once the copy is finished.
        Library.Common.LibraryDatabase.ExecuteNonQuery("ALTER TABLE Recipe RENAME TO RecipeOld")

        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE TABLE Recipe (" & _
                                                       "RecipeID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, " & _
                                                       "Name TEXT NOT NULL, " & _
                                                       "WebAddress TEXT NOT NULL, " & _
                                                       "PreparationTime INTEGER, " & _
                                                       "CookingTime INTEGER, " & _
                                                       "InactiveTime INTEGER, " & _
                                                       "TotalTime INTEGER, " & _
                                                       "Servings INTEGER, " & _
                                                       "Yield TEXT NOT NULL, " & _
                                                       "Favorite TEXT NOT NULL, " & _
                                                       "TrySoon TEXT NOT NULL, " & _
                                                       "Prepared TEXT NOT NULL, " & _
                                                       "Deleted TEXT NOT NULL, " & _
                                                       "Categories BLOB, " & _
                                                       "Tags BLOB" & _
                                                       ")")

        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE INDEX IDX_RECIPE_SERVINGS ON Recipe(Servings ASC)")
        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE INDEX IDX_RECIPE_PREPARATIONTIME ON Recipe(PreparationTime ASC)")
        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE INDEX IDX_RECIPE_COOKINGTIME ON Recipe(CookingTime ASC)")
        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE INDEX IDX_RECIPE_INACTIVETIME ON Recipe(InactiveTime ASC)")
        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE INDEX IDX_RECIPE_TOTALTIME ON Recipe(TotalTime ASC)")

        ' Parameters 0 to 12 are filled by position from the matching SELECT columns. Tags and
        ' WebAddress keep their initial NULL and empty values for every copied row, because they
        ' are never reassigned.
        Dim insertParameters = New List(Of System.Data.SQLite.SQLiteParameter)()
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@RecipeID"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Name"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@PreparationTime"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@CookingTime"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@InactiveTime"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@TotalTime"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Servings"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Yield"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Favorite"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@TrySoon"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Prepared"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Deleted"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Categories"))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@Tags", DBNull.Value))
        insertParameters.Add(New System.Data.SQLite.SQLiteParameter("@WebAddress", ""))

        Using cmd = Library.Common.LibraryDatabase.GetSqliteCommand("SELECT RecipeID, Name, PreparationTime, CookingTime, InactiveTime, TotalTime, Servings, Yield, Favorite, TrySoon, Prepared, Deleted, Categories FROM RecipeOld")
            Using rdr = cmd.ExecuteReader

                ' Shared by the four time columns; each TryParseTime call overwrites it.
                Dim timeInMinutes As Integer

                While rdr.Read

                    insertParameters(0).Value = rdr.GetInt32(0)
                    insertParameters(1).Value = rdr.GetString(1)

                    ' A time that fails to parse, or that parses to zero or less, is stored as
                    ' NULL rather than 0. The same rule applies to each of the four time columns.
                    If Time.TryParseTime(rdr.GetString(2), timeInMinutes) AndAlso timeInMinutes > 0 Then
                        insertParameters(2).Value = timeInMinutes
                    Else
                        insertParameters(2).Value = DBNull.Value
                    End If

                    If Time.TryParseTime(rdr.GetString(3), timeInMinutes) AndAlso timeInMinutes > 0 Then
                        insertParameters(3).Value = timeInMinutes
                    Else
                        insertParameters(3).Value = DBNull.Value
                    End If

                    If Time.TryParseTime(rdr.GetString(4), timeInMinutes) AndAlso timeInMinutes > 0 Then
                        insertParameters(4).Value = timeInMinutes
                    Else
                        insertParameters(4).Value = DBNull.Value
                    End If

                    If Time.TryParseTime(rdr.GetString(5), timeInMinutes) AndAlso timeInMinutes > 0 Then
                        insertParameters(5).Value = timeInMinutes
                    Else
                        insertParameters(5).Value = DBNull.Value
                    End If

                    ' Example: " 4 Servings" becomes "4 servings", loses its suffix to give
                    ' "4", and stores 4. Text such as "4-6" fails to parse and stores NULL.
                    Dim servingString = rdr.GetString(6).Trim().ToLower()
                    ' The 8 and 9 characters removed are the lengths of " serving" and "
                    ' servings", so "1 serving" becomes "1".
                    If servingString.EndsWith(" serving") Then
                        servingString = servingString.Substring(0, servingString.Length - 8)
                    End If
                    If servingString.EndsWith(" servings") Then
                        servingString = servingString.Substring(0, servingString.Length - 9)
                    End If

                    Dim servings As Integer
                    If Int32.TryParse(servingString, servings) AndAlso servings > 0 Then
                        insertParameters(6).Value = servings
                    Else
                        insertParameters(6).Value = DBNull.Value
                    End If

                    ' Yield and the four flag columns are copied unchanged as text.
                    insertParameters(7).Value = rdr.GetString(7)
                    insertParameters(8).Value = rdr.GetString(8)
                    insertParameters(9).Value = rdr.GetString(9)
                    insertParameters(10).Value = rdr.GetString(10)
                    insertParameters(11).Value = rdr.GetString(11)

                    ' GetBytes with a Nothing buffer returns the blob's length, and the second
                    ' call copies that many bytes. A zero length gives an empty array (New
                    ' Byte(-1)), and any exception while reading stores NULL instead.
                    Try

                        ' Try to read the array
                        Dim length As Integer = CInt(rdr.GetBytes(12, 0, Nothing, 0, 0))

                        ' Allocate a buffer the size of the categories array
                        Dim buffer = New Byte(length - 1) {}

                        rdr.GetBytes(12, 0, buffer, 0, length)

                        insertParameters(12).Value = buffer

                    Catch ex As Exception
                        insertParameters(12).Value = DBNull.Value
                    End Try

                    ' The same parameter list is reused for every row with its values reset above.
                    ' RecipeID is passed explicitly, so each recipe keeps its old ID.
                    Library.Common.LibraryDatabase.ExecuteNonQuery("INSERT INTO Recipe (RecipeID, Name, WebAddress, PreparationTime, CookingTime, InactiveTime, TotalTime, Servings, Yield, Favorite, TrySoon, Prepared, Deleted, Categories, Tags) VALUES (@RecipeID, @Name, @WebAddress, @PreparationTime, @CookingTime, @InactiveTime, @TotalTime, @Servings, @Yield, @Favorite, @TrySoon, @Prepared, @Deleted, @Categories, @Tags)", insertParameters)

                End While
            End Using
        End Using

        ' Dropped only after every old row has been read and inserted.
        Library.Common.LibraryDatabase.ExecuteNonQuery("DROP TABLE RecipeOld")

        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE TABLE Tag (" & _
                                                       "TagID INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL, " & _
                                                       "Name TEXT NOT NULL" & _
                                                       ")")

        Library.Common.LibraryDatabase.ExecuteNonQuery("CREATE TABLE Version (" & _
                                                       "VersionNumber INTEGER NOT NULL" & _
                                                       ")")

        ' Records version 2, so the second version check in DoWork then runs
        ' UpgradeLibraryToVersion3.
        Library.Common.LibraryDatabase.ExecuteNonQuery("INSERT INTO Version (VersionNumber) VALUES (2)")

        Library.Common.LibraryDatabase.CommitTransaction()

        ' Rebuilds the database file after the old table has been dropped.
        Library.Common.LibraryDatabase.ExecuteNonQuery("VACUUM")

    End Sub

    ''' <summary>
    ''' Creates one thumbnail per recipe from its first photo by SortOrder, then sets the version to
    ''' 3. This step does not run inside a transaction.
    ''' </summary>
    Private Sub UpgradeLibraryToVersion3()

        Dim tempPhotoFolderPath As String = Path.Combine(My.Application.PhotosPath, "Temp")
        If Not Directory.Exists(tempPhotoFolderPath) Then Directory.CreateDirectory(tempPhotoFolderPath)

        Dim thumbnailFolderPath As String = Path.Combine(My.Application.LibraryFolderPath, "Thumbnails")
        If Not Directory.Exists(thumbnailFolderPath) Then Directory.CreateDirectory(thumbnailFolderPath)

        Dim tempThumbFolderPath As String = Path.Combine(thumbnailFolderPath, "Temp")
        If Not Directory.Exists(tempThumbFolderPath) Then Directory.CreateDirectory(tempThumbFolderPath)

        Using cmd = Library.Common.LibraryDatabase.GetSqliteCommand("SELECT RecipeID, Filename FROM RecipePhoto ORDER BY RecipeID, SortOrder")
            Using rdr = cmd.ExecuteReader

                ' Rows are sorted by RecipeID, so comparing each row with the previous ID picks
                ' the first photo of each recipe; later photos of the same recipe are skipped.
                Dim previousRecipeID As Integer = 0

                While rdr.Read

                    Dim recipeID As Integer = rdr.GetInt32(0)

                    ' If this is the first photo for the recipe, then create the thumbnail.
                    If recipeID <> previousRecipeID Then

                        previousRecipeID = recipeID

                        Dim photoFilePath As String = Path.Combine(My.Application.PhotosPath, rdr.GetString(1))
                        ' The thumbnail is named after the recipe ID; for example, recipe 12 gives
                        ' Thumbnails\12.jpg.
                        Dim thumbFilePath As String = Path.Combine(thumbnailFolderPath, previousRecipeID & ".jpg")

                        ' An existing thumbnail is removed first, so a failed Save leaves no older
                        ' image behind.
                        If File.Exists(thumbFilePath) Then File.Delete(thumbFilePath)

                        ' A photo that fails to save, for example one that is missing or
                        ' unreadable, is ignored so that the remaining recipes still get
                        ' thumbnails; that recipe simply has none.
                        Try
                            My.Application.ThumbnailGenerator.Save(photoFilePath, thumbFilePath)
                        Catch ex As Exception
                        End Try

                    End If

                End While

            End Using
        End Using

        ' Set even when some thumbnails failed, so this step does not run again on the next
        ' startup.
        Library.Common.LibraryDatabase.ExecuteNonQuery("UPDATE Version SET VersionNumber = 3")

    End Sub

    Private Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' A loading error is thrown again on the UI thread, where the application's handler shows
        ' it and shuts down; startup is not reported as completed.
        If e.Error IsNot Nothing Then System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.Error).Throw()
        RaiseEvent Completed()
    End Sub

    Private Sub WorkerProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Pairs the step text from _message with the reported percentage.
        RaiseEvent ProgressChanged(_message, e.ProgressPercentage)
    End Sub

End Class
