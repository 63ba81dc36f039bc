' Holds application-wide state (folder paths, shared services set by other code, version strings)
' and steers startup, unhandled errors and shutdown. Startup sets _isLoaded, runs a modal splash
' screen with an Initializer, then sets _isInitialized and shows the main window. The error
' handler reads these flags to choose between an in-app error box and a plain message box followed
' by shutdown. On exit, pending deletes are committed, leftover files removed, and the library,
' lexicon and settings stores closed in that order. GetCategoryString turns a recipe's categories
' and tags into display text.
Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Threading
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Database.Lexicon
Imports QuabeLix.Utilities

Partial Public Class Application

    ''' <summary>
    ''' Built by plain concatenation with a trailing backslash; LogError and CleanUp combine it with
    ''' "error.txt" and the Thumbnails\Temp folder.
    ''' </summary>
    Private _libraryFolderPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\QuabeLix Software\QuabeLix Cookbook\"
    Private _applicationDataFolderPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\QuabeLix Software\QuabeLix Cookbook\"
    ''' <summary>
    ''' Ends in a backslash because CleanUp appends photo file names to it with no separator.
    ''' </summary>
    Private _photosPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\QuabeLix Software\QuabeLix Cookbook\Photos\"

    Private _globalUndoProvider As UndoProvider
    Public Property GlobalUndoProvider() As UndoProvider
        Get
            Return _globalUndoProvider
        End Get
        Set(ByVal value As UndoProvider)
            _globalUndoProvider = value
        End Set
    End Property

    Public ApplicationName As String = "QuabeLix Cookbook"
    ''' <summary>
    ''' Read by UserAgentString and, through My.Application, by the About dialog's version text.
    ''' </summary>
    Public Version As String = "1.1.1"
    ''' <summary>
    ''' The user-agent header of the update download: the application name and version, as
    ''' "QuabeLix Cookbook/1.1.1".
    ''' </summary>
    Public ReadOnly Property UserAgentString As String
        Get
            Return ApplicationName & "/" & Version
        End Get
    End Property
    Public ReadOnly Property LibraryFolderPath As String
        Get
            Return _libraryFolderPath
        End Get
    End Property
    Public ReadOnly Property ApplicationDataFolderPath As String
        Get
            Return _applicationDataFolderPath
        End Get
    End Property
    Public ReadOnly Property PhotosPath As String
        Get
            Return _photosPath
        End Get
    End Property

    ''' <summary>
    ''' Set once the splash screen finishes without shutting down; while false, the error handler
    ''' ends the application after showing any error.
    ''' </summary>
    Private _isInitialized As Boolean = False
    ''' <summary>
    ''' Set at the start of Startup; before that, unhandled errors take the plain message-box path
    ''' and end the application.
    ''' </summary>
    Private _isLoaded As Boolean = False
    ''' <summary>
    ''' True while an error box is shown, so an error raised meanwhile takes the message-box path
    ''' instead of opening a second error box.
    ''' </summary>
    Private _handlingError As Boolean = False

    Private _myIngredientParser As IIngredientParser
    Public Property MyIngredientParser As IIngredientParser
        Get
            Return _myIngredientParser
        End Get
        Set(ByVal value As IIngredientParser)
            _myIngredientParser = value
        End Set
    End Property

    Private _ThumbnailGenerator As IThumbnailGenerator
    Public Property ThumbnailGenerator As IThumbnailGenerator
        Get
            Return _ThumbnailGenerator
        End Get
        Set(ByVal value As IThumbnailGenerator)
            _ThumbnailGenerator = value
        End Set
    End Property

    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        If _isLoaded And Not _handlingError Then
            _handlingError = True

            ' Database errors show their error code and are marked handled, so an initialized
            ' application keeps running.
            If TypeOf e.Exception Is SQLiteException Then
                ' If showing or logging the error fails, that failure is swallowed and e.Handled
                ' stays unset.
                Try
                    Dim ex = CType(e.Exception, SQLiteException)
                    ErrorBox.ShowErrorBox(TryCast(sender, Window), "An unknown database error occurred", "Error code " & ex.ErrorCode & ". If the problem persists, restart QuabeLix Cookbook.")
                    LogError(e.Exception)
                    e.Handled = True
                Catch

                End Try
            ElseIf TypeOf e.Exception Is FileNotFoundException Then
                Try
                    Dim ex = CType(e.Exception, FileNotFoundException)
                    ' A FileNotFoundException whose message is exactly "database" means the
                    ' database file is missing; the application shuts down and the exception is
                    ' left unhandled.
                    If ex.Message = "database" Then
                        ErrorBox.ShowErrorBox(TryCast(sender, Window), "Database not found", ex.FileName)
                        LogError(e.Exception)
                        Shutdown()
                    Else
                        ErrorBox.ShowErrorBox(TryCast(sender, Window), "File not found", ex.FileName)
                        LogError(e.Exception)
                        e.Handled = True
                    End If
                Catch

                End Try
            Else
                Try
                    ErrorBox.ShowErrorBox(TryCast(sender, Window), "An unknown error occurred. If the problem persists, restart QuabeLix Cookbook.", e.Exception.Message)
                    LogError(e.Exception)
                    e.Handled = True
                Catch

                End Try
            End If

            _handlingError = False
            ' Errors raised during splash loading end the application even when marked handled
            ' above.
            If Not _isInitialized Then
                Shutdown()
            End If
        Else
            ' Reached before Startup has run or while another error is being shown; only a
            ' standard message box is used here.
            MessageBox.Show(String.Format("An unknown error occurred:" & vbNewLine & "{0}", e.Exception.Message), "", MessageBoxButton.OK, MessageBoxImage.Error)

            LogError(e.Exception)

            Shutdown()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites error.txt on each call, writing the exception and then each inner exception in
    ''' turn, separated by blank lines; any write failure is swallowed so logging cannot raise from
    ''' inside the error handler.
    ''' </summary>
    Private Sub LogError(ByVal e As Exception)
        Try
            If Not IO.Directory.Exists(_libraryFolderPath) Then
                IO.Directory.CreateDirectory(_libraryFolderPath)
            End If
            Using writer As StreamWriter = New StreamWriter(Path.Combine(_libraryFolderPath, "error.txt"), False)
                writer.WriteLine(e.ToString)
                While e.InnerException IsNot Nothing
                    e = e.InnerException
                    writer.WriteLine()
                    writer.WriteLine(e.ToString)
                End While
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        _isLoaded = True

        ' ShowDialog blocks until the splash closes, so all loading finishes before the main
        ' window is built.
        Dim splash As SplashScreen = New SplashScreen(New Initializer())
        splash.ShowDialog()
        ' A loading error has shut the application down, so no main window is made.
        If Dispatcher.HasShutdownStarted Then Exit Sub

        _isInitialized = True

        Dim main As MainWindow = New MainWindow()
        Me.MainWindow = main
        main.Show()
        ' Switched only after the main window is shown, so from then on closing that window ends
        ' the application.
        ShutdownMode = ShutdownMode.OnMainWindowClose
    End Sub

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        Try
            ' Failures in CleanUp are swallowed so the three stores below still get closed.
            CleanUp()
        Catch

        End Try

        Library.Common.Close()
        Lexicon.Common.Close()
        Settings.Common.Close()
    End Sub

    Public Sub CleanUp()
        ' Commit deleted recipes and calendar entries.
        Library.Recipe.CommitDeletes()
        Library.CalendarRecipe.CommitDeletes()

        ' Photo files are deleted before the photo deletes are committed, since the pending
        ' records supply the file names; each failed delete is skipped so the rest still go.
        For Each photo In Library.RecipePhoto.FindAllDeleted
            Try
                My.Computer.FileSystem.DeleteFile(My.Application.PhotosPath & photo.Filename)
            Catch ex As Exception

            End Try
        Next
        Library.RecipePhoto.CommitDeletes()

        Try
            ' Empties the temporary thumbnails folder; if the folder is missing, the enumeration
            ' throws and this step is skipped.
            For Each filename In Directory.EnumerateFiles(Path.Combine(LibraryFolderPath, "Thumbnails", "Temp"))
                My.Computer.FileSystem.DeleteFile(filename)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list: for each top-level category (the IDs stored under key 0, in
    ''' stored order) the recipe's categories descending from it, sorted, then all tag names sorted.
    ''' E.g. roots Course then Cuisine, categories Italian and Dinner, tags "quick" and "easy" give
    ''' "Dinner, Italian, easy, quick". Duplicate names in a group collapse, and a category under no
    ''' root is left out.
    ''' </summary>
    Public Function GetCategoryString(ByVal recipeID As Integer) As String

        Dim result = New StringBuilder()

        Dim categories = Library.Recipe.RecipeCategories.Item(recipeID)
        Dim tags = Library.Recipe.RecipeTags.Item(recipeID)
        Dim isFirst = True

        If categories.Count + tags.Count = 0 Then
            Return ""
        End If

        For Each rootID In Lexicon.Category.Children.Item(0)
            Dim sortedNames = New SortedSet(Of String)()
            For Each categoryID In categories
                If Lexicon.Category.Descendants.Item(rootID).Contains(categoryID) Then
                    sortedNames.Add(Lexicon.Category.Categories.Item(categoryID).Name)
                End If
            Next
            For Each name In sortedNames
                ' isFirst is shared across categories and tags, so a comma goes before every name
                ' except the first overall.
                If isFirst = False Then
                    result.Append(", ")
                End If
                result.Append(name)
                isFirst = False
            Next
        Next

        Dim sortedTags = New SortedSet(Of String)()
        For Each tagID In tags
            sortedTags.Add(Library.Tag.Tags.Item(tagID).Name)
        Next
        For Each tag In sortedTags
            If isFirst = False Then
                result.Append(", ")
            End If
            result.Append(tag)
            isFirst = False
        Next

        Return result.ToString
    End Function

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' A new AssemblyInfo is built for the running assembly on each read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo([Assembly].GetExecutingAssembly())
        End Get
    End Property
End Class
