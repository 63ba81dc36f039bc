Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports QuabeLix.Database.Library
Imports QuabeLix.Database.Library.Common
Imports QuabeLix.Database.Library.Import
Imports QuabeLix.Database.Lexicon

''' <summary>
''' Interaction logic for ImportDialog.xaml
''' </summary>
Partial Public Class ImportDialog
    Private _bw As BackgroundWorker
    Private _mmfImporter As MmfImporter
    Private _mx2Importer As Mx2Importer
    Private _filenames As IEnumerable(Of String)
    Private _cookbook As String
    Private _website As String
    Private _source As String
    Private _author As String
    Private _categoryIDs As HashSet(Of Integer)
    Private _tagIDs As HashSet(Of Integer)
    ''' <summary>
    ''' These are written on the worker thread and read in ProgressChanged on the UI thread.
    ''' </summary>
    Private _statusText As String = ""
    Private _disableCancel As Boolean = False
    ''' <summary>
    ''' The caller reads these IDs after the dialog closes.
    ''' </summary>
    Public ImportedRecipeIDs As New HashSet(Of Integer)
    Public ImportedTagIDs As New HashSet(Of Integer)

    ''' <summary>
    ''' Imports recipes from Meal Master or MX2 format files
    ''' </summary>
    ''' <param name="filenames">Filenames (must not be null or empty)</param>
    ''' <param name="cookbook">Cookbook name (null if none)</param>
    ''' <param name="website">Website (null if none)</param>
    ''' <param name="source">Source (null if none)</param>
    ''' <param name="author">Author (null if none)</param>
    ''' <param name="categoryIDs">Category IDs (empty if none)</param>
    ''' <param name="tagIDs">Tag IDs (empty if none)</param>
    Public Sub New(ByVal filenames As IEnumerable(Of String), ByVal cookbook As String, ByVal website As String, _
        ByVal source As String, ByVal author As String, ByVal categoryIDs As HashSet(Of Integer), ByVal tagIDs As HashSet(Of Integer))

        InitializeComponent()
        _filenames = filenames
        _cookbook = cookbook
        _website = website
        _source = source
        _author = author
        _categoryIDs = categoryIDs
        _tagIDs = tagIDs
        _bw = New BackgroundWorker()
        _bw.WorkerReportsProgress = True
        _bw.WorkerSupportsCancellation = True
        AddHandler _bw.DoWork, AddressOf DoWork
        AddHandler _bw.ProgressChanged, AddressOf ProgressChanged
        AddHandler _bw.RunWorkerCompleted, AddressOf RunWorkerCompleted
        ' The import starts as soon as the dialog is constructed.
        _bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Cancels the import process
    ''' </summary>
    Private Sub CancelClick()
        ' Cancel goes through Close so the Closing handler issues the cancel request.
        Close()
    End Sub

    ''' <summary>
    ''' Imports in background thread
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Event arguments</param>
    Private Sub DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ' Begin a transaction

        LibraryDatabase.BeginTransaction()

        ' Count recipes in all files

        Dim totalRecipeCount As Integer = 0
        ' The first pass totals recipes across all files so progress spans the whole import. Files
        ' with other extensions are skipped in both passes.
        For Each filename In _filenames
            ' The extension is lowercased so ".MMF" matches too.
            If Path.GetExtension(filename).ToLower() = ".mmf" Then
                totalRecipeCount += MmfImporter.GetRecipeCount(filename)
            ElseIf Path.GetExtension(filename).ToLower() = ".mx2" Then
                totalRecipeCount += Mx2Importer.GetRecipeCount(filename)
            End If
        Next

        ' This counts recipes in files already processed and offsets the progress of the current
        ' file.
        Dim currentRecipeCount As Integer = 0

        For Each filename In _filenames

            ' Mealmaster

            If Path.GetExtension(filename).ToLower() = ".mmf" Then

                ' Load file

                _mmfImporter = New MmfImporter()
                _mmfImporter.LoadFromFile(filename)

                ' Parse recipes

                For recipeIndex = 0 To _mmfImporter.RecipeCount - 1

                    ' Check for cancellation

                    If _bw.CancellationPending Then
                        ' Setting Cancel makes RunWorkerCompleted see Cancelled and keeps the
                        ' commit at the end from running.
                        e.Cancel = True
                        ' Status and flag are set before ReportProgress because ProgressChanged
                        ' reads them on the UI thread.
                        _statusText = "Cancelling..."
                        _disableCancel = True
                        _bw.ReportProgress(0)
                        ' The rollback runs before the cleanup calls. Both ID sets were filled
                        ' inside the transaction, so they list everything this import added.
                        LibraryDatabase.RollbackTransaction()
                        Recipe.Cleanup(ImportedRecipeIDs)
                        Database.Library.Tag.Cleanup(ImportedTagIDs)
                        Exit For
                    End If

                    ' Parse recipe

                    Dim newRecipe As Recipe = Nothing
                    Dim categoryIDs As HashSet(Of Integer) = Nothing
                    Dim tagNames As IEnumerable(Of String) = Nothing
                    ' The steps below use all three outputs without a null check.
                    _mmfImporter.ParseRecipe(recipeIndex, newRecipe, categoryIDs, tagNames)

                    ' Proper case the name

                    newRecipe.Name = StrConv(newRecipe.Name, VbStrConv.ProperCase)
                    ' The name is trimmed first so a whitespace-only name also gets the fallback.
                    If newRecipe.Name.Trim().Length = 0 Then
                        newRecipe.Name = "Unnamed Recipe"
                    End If

                    ' Update cookbook, website, source, and author

                    If _cookbook IsNot Nothing Then
                        newRecipe.Cookbook = _cookbook
                    End If
                    If _website IsNot Nothing Then
                        newRecipe.Website = _website
                    End If
                    If _source IsNot Nothing Then
                        newRecipe.Source = _source
                    End If
                    If _author IsNot Nothing Then
                        newRecipe.Author = _author
                    End If

                    ' Combine category information

                    For Each newCategoryID In _categoryIDs
                        ' A chosen category is skipped when the parsed categories already include
                        ' any of its descendants, so a specific category is not joined by its
                        ' broader parent.
                        If Not Category.Descendants(newCategoryID).Overlaps(categoryIDs) Then
                            categoryIDs.Add(newCategoryID)
                        End If
                    Next

                    Dim allTagIDs As New HashSet(Of Integer)

                    ' Lookup (or write) tags

                    For Each tagName In tagNames
                        ' Lookup keys are lowercase, so tag names match regardless of case. A
                        ' missing tag is created with its original casing.
                        If Database.Library.Tag.Lookup.ContainsKey(tagName.ToLower()) Then
                            allTagIDs.Add(Database.Library.Tag.Lookup(tagName.ToLower()))
                        Else
                            Dim newTag = New Tag(tagName)
                            newTag.Insert()
                            ' A tag whose insert gave no positive ID is left off the recipe.
                            If newTag.TagID > 0 Then
                                allTagIDs.Add(newTag.TagID)
                                ' Only tags created by this import are recorded here, so
                                ' cancelling never passes pre-existing tags to cleanup.
                                ImportedTagIDs.Add(newTag.TagID)
                            End If
                        End If
                    Next

                    ' User-chosen tags are added to the parsed ones, and the set drops duplicates.
                    allTagIDs.UnionWith(_tagIDs)

                    ' Save recipe

                    newRecipe.Insert()

                    ' Update category and tag relationships
                    newRecipe.UpdateCategoryIDs(categoryIDs)
                    newRecipe.UpdateTagIDs(allTagIDs)

                    ' Add to hashsets
                    ImportedRecipeIDs.Add(newRecipe.RecipeID)

                    _statusText = newRecipe.Name
                    ' Multiplying before the integer division keeps early progress from truncating
                    ' to 0. For example, with 10 recipes in the first file and 40 in all, the 5th
                    ' recipe of the second file gives (10 + 4 + 1) * 100 \ 40 = 37.
                    _bw.ReportProgress((currentRecipeCount + recipeIndex + 1) * 100 \ totalRecipeCount)

                Next

                ' Check for cancellation

                If e.Cancel Then
                    ' The Exit For above only left the recipe loop, and this one leaves the file
                    ' loop.
                    Exit For
                End If

                ' Update recipe count

                currentRecipeCount += _mmfImporter.RecipeCount

                ' MX2 format

            ElseIf Path.GetExtension(filename).ToLower() = ".mx2" Then

                ' Load file

                _mx2Importer = New Mx2Importer()
                _mx2Importer.LoadFromFile(filename)

                ' Parse recipes

                For recipeIndex = 0 To _mx2Importer.RecipeCount - 1

                    ' Check for cancellation

                    If _bw.CancellationPending Then
                        ' These are the same cancel steps as the Meal Master branch.
                        e.Cancel = True
                        _statusText = "Cancelling..."
                        _disableCancel = True
                        _bw.ReportProgress(0)
                        LibraryDatabase.RollbackTransaction()
                        Recipe.Cleanup(ImportedRecipeIDs)
                        Database.Library.Tag.Cleanup(ImportedTagIDs)
                        Exit For
                    End If

                    ' Parse recipe

                    Dim newRecipe As Recipe = Nothing
                    Dim categoryIDs As HashSet(Of Integer) = Nothing
                    Dim tagNames As IEnumerable(Of String) = Nothing
                    _mx2Importer.ParseRecipe(recipeIndex, newRecipe, categoryIDs, tagNames)

                    ' Proper case the name

                    newRecipe.Name = StrConv(newRecipe.Name, VbStrConv.ProperCase)
                    If newRecipe.Name.Trim().Length = 0 Then
                        newRecipe.Name = "Unnamed Recipe"
                    End If

                    ' Update cookbook, website, source, and author

                    If _cookbook IsNot Nothing Then
                        newRecipe.Cookbook = _cookbook
                    End If
                    If _website IsNot Nothing Then
                        newRecipe.Website = _website
                    End If
                    If _source IsNot Nothing Then
                        newRecipe.Source = _source
                    End If
                    If _author IsNot Nothing Then
                        newRecipe.Author = _author
                    End If

                    ' Combine category information

                    For Each newCategoryID In _categoryIDs
                        If Not Category.Descendants(newCategoryID).Overlaps(categoryIDs) Then
                            categoryIDs.Add(newCategoryID)
                        End If
                    Next

                    Dim allTagIDs As New HashSet(Of Integer)

                    ' Lookup (or write) tags

                    For Each tagName In tagNames
                        If Database.Library.Tag.Lookup.ContainsKey(tagName.ToLower()) Then
                            allTagIDs.Add(Database.Library.Tag.Lookup(tagName.ToLower()))
                        Else
                            Dim newTag = New Tag(tagName)
                            newTag.Insert()
                            If newTag.TagID > 0 Then
                                allTagIDs.Add(newTag.TagID)
                                ImportedTagIDs.Add(newTag.TagID)
                            End If
                        End If
                    Next

                    allTagIDs.UnionWith(_tagIDs)

                    ' Save recipe

                    newRecipe.Insert()

                    ' Update category and tag relationships
                    newRecipe.UpdateCategoryIDs(categoryIDs)
                    newRecipe.UpdateTagIDs(allTagIDs)

                    ' Add to hashsets
                    ImportedRecipeIDs.Add(newRecipe.RecipeID)

                    _statusText = newRecipe.Name
                    ' This is the same progress formula as the Meal Master branch.
                    _bw.ReportProgress((currentRecipeCount + recipeIndex + 1) * 100 \ totalRecipeCount)

                Next

                ' Check for cancellation

                If e.Cancel Then
                    Exit For
                End If

                ' Update recipe count

                currentRecipeCount += _mx2Importer.RecipeCount

            End If

        Next

        ' A cancelled run has already rolled back, so only an uncancelled run commits.
        If Not e.Cancel Then

            ' Commit the transaction

            _statusText = "Committing recipes to database..."
            ' Cancel is disabled and reported before the commit starts, so a cancel cannot be
            ' requested during it.
            _disableCancel = True
            _bw.ReportProgress(100)
            LibraryDatabase.CommitTransaction()

        End If

    End Sub

    ''' <summary>
    ''' Background worker complete
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Event arguments</param>
    Private Sub RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Cancellation is checked before error, so a cancelled run shows only the cancel message.
        If e.Cancelled Then
            MessageBox.Show("Import cancelled.", "QuabeLix Cookbook")
        ElseIf e.Error IsNot Nothing Then
            ' A failed import leaves its transaction open: it is undone as a cancelled one is.
            LibraryDatabase.RollbackTransaction()
            Recipe.Cleanup(ImportedRecipeIDs)
            Database.Library.Tag.Cleanup(ImportedTagIDs)
            ErrorBox.ShowErrorBox(Me, "Error importing recipes", e.Error.Message)
        Else
            ' The result is set before closing so the Closing handler sees True and does not
            ' request cancellation.
            DialogResult = True
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Progress changed
    ''' </summary>
    ''' <param name="sender">Sender</param>
    ''' <param name="e">Event arguments</param>
    Private Sub ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ImportProgressBar.Value = e.ProgressPercentage
        StatusTextBlock.Text = _statusText
        ' Disabling cancel needs to be done in UI thread so we aren't cancelling and committing at the same time
        If _disableCancel Then
            CancelButton.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Closing event
    ''' </summary>
    Private Sub ImportDialog_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        ' While the worker runs, a close from the button or the title bar only requests
        ' cancellation; the window stays open until RunWorkerCompleted closes it. A cancel
        ' requested during the commit is not checked again, so the import still succeeds.
        If _bw.IsBusy Then
            e.Cancel = True
            _bw.CancelAsync()
            Exit Sub
        End If
        ' Any close without a result counts as False.
        If Not DialogResult.HasValue Then
            DialogResult = False
        End If
    End Sub

End Class
