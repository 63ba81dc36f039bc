' Runs a modal window for editing one recipe's text fields, cookbook, servings, times, categories,
' tags and photos, and saves every edit as a single undoable batch. The constructor loads the
' recipe into the controls and records its saved categories, tags, photo IDs and sort orders.
' Later edits are compared against those records by UpdateAreUnsavedChanges, which enables or
' disables Apply. SaveChanges builds edit commands for only what differs, runs them inside a
' transaction, registers them with the global undo provider and then reloads the saved state as
' the new baseline. A rich-text capture box lets pasted text be split into fields by selecting it
' and colouring what was taken.
Imports QuabeLix.Database
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.IO
Imports System.Windows.Interop
Imports Microsoft.Win32

Public Class RecipeEditDialog
    Inherits Window

#Region " P/Invoke for Win32 window styling "

    ' Constants used in P/Invoke commands  
    Private Const WM_SETICON As UInt32 = &H80
    ''' <summary>
    ''' Index values for GetWindowLong and SetWindowLong that select the normal style word and the
    ''' extended style word of the window.
    ''' </summary>
    Private Const GWL_STYLE As Integer = -16
    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_SYSMENU As UInt32 = &H80000
    Private Const WS_MAXIMIZEBOX As UInt32 = &H10000
    Private Const WS_MINIMIZEBOX As UInt32 = &H20000
    Private Const WS_EX_CONTEXTHELP As UInt32 = &H400
    Private Const WS_EX_DLGMODALFRAME As UInt32 = &H1
    Private Const SWP_NOSIZE As UInt32 = &H1
    Private Const SWP_NOMOVE As UInt32 = &H2
    Private Const SWP_NOZORDER As UInt32 = &H4
    Private Const SWP_NOACTIVATE As UInt32 = &H10
    Private Const SWP_FRAMECHANGED As UInt32 = &H20
    Private Const SWP_NOREPOSITION As UInt32 = &H200
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_CONTEXTHELP As Integer = &HF180

    ' Function to get the current window style
    <DllImport("user32.dll")> _
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As UInt32
    End Function

    ' Function to  modify the window style  
    <DllImport("user32.dll")> _
    Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As UInt32) As Integer
    End Function

    ' Function required to notify the window of changes to the frame
    <DllImport("user32.dll")> _
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, _
                                         ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInt32) As Boolean
    End Function

    ' Function to remove the icon
    <DllImport("user32.dll")> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Method override used to access the window as the handle is now available  '
    ' Note that we are changing the WS_EX_DLGMODALFRAME WindowStyle in addition '
    ' To disabling the min/max boxes and removing the icon. This makes the icon '
    ' not show up in the title even when set.                                   '
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        ' The base call must come first; the window handle exists only from this point on, so none
        ' of the Win32 styling can be done in the constructor.
        MyBase.OnSourceInitialized(e)
        Dim hwnd = New WindowInteropHelper(Me).Handle
        ' Clears the minimize and maximize bits and keeps the other style bits as they are.
        SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE) And Not WS_MAXIMIZEBOX And Not WS_MINIMIZEBOX)
        ' Adding the modal-dialog frame extended style is what keeps the title bar free of an
        ' icon.
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)
        ' WM_SETICON takes 0 for the small icon and 1 for the big icon; sending a null icon handle
        ' removes each one.
        SendMessage(hwnd, WM_SETICON, New IntPtr(0), IntPtr.Zero)
        SendMessage(hwnd, WM_SETICON, New IntPtr(1), IntPtr.Zero)
        ' Style changes made with SetWindowLong take effect only once the frame is recalculated,
        ' which SWP_FRAMECHANGED asks for; the other flags stop the call from moving, resizing,
        ' reordering or activating the window.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, SWP_NOREPOSITION Or SWP_FRAMECHANGED Or SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_NOMOVE Or SWP_NOSIZE)

        ' Registers a message hook on the window's HwndSource so that system commands can be seen
        ' before WPF handles them.
        Dim hs = DirectCast(PresentationSource.FromVisual(Me), HwndSource)
        hs.AddHook(New HwndSourceHook(AddressOf HelpHook))
    End Sub 'OnSourceInitialized

    ''' <summary>
    ''' Window procedure hook: it answers the context-help system command by calling ShowHelp and
    ''' marking the message handled. For every other message it returns zero and leaves handled
    ''' False, so normal processing continues.
    ''' </summary>
    Private Function HelpHook(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, _
                                 ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' The low four bits of a WM_SYSCOMMAND wParam are used by the system, so they are masked
        ' off before comparing with SC_CONTEXTHELP.
        If (msg = WM_SYSCOMMAND) AndAlso ((CInt(wParam) And &HFFF0) = SC_CONTEXTHELP) Then
            ShowHelp()
            handled = True
        End If
        Return IntPtr.Zero
    End Function 'HelpHook

    Private Sub ShowHelp()
    End Sub

#End Region

#Region " Fields and Properties "

    ''' <summary>
    ''' Shared by every instance of the dialog, so the file picker reopens in the folder used last,
    ''' even in a dialog opened later.
    ''' </summary>
    Private Shared _lastDirectory As String = Nothing

    ''' <summary>
    ''' Working copy of the recipe. SaveChanges replaces it with a freshly loaded copy, so its field
    ''' values serve as the last saved values that UpdateAreUnsavedChanges compares the controls
    ''' against.
    ''' </summary>
    Private _recipe As Recipe

    ''' <summary>
    ''' Clone of the recipe as it was when the dialog opened; it is not reassigned after the
    ''' constructor.
    ''' </summary>
    Private ReadOnly _initialRecipe As Recipe

    ''' <summary>
    ''' IDs of the categories and tags currently shown as breadcrumbs; the Include and Remove
    ''' handlers change these sets, and the saved state is kept in the matching _lastSaved sets.
    ''' </summary>
    Private ReadOnly _currentCategoryIDs As HashSet(Of Integer)
    Private ReadOnly _currentTagIDs As HashSet(Of Integer)

    ''' <summary>
    ''' Photos that are already in the library and have been removed from the list. They are deleted
    ''' only when changes are saved, so Cancel leaves them in place.
    ''' </summary>
    Private ReadOnly _photosToDelete As IList(Of RecipePhoto)

    ''' <summary>
    ''' IDs and sort orders of the photos as of the last load or save. HavePhotoSortOrdersChanged
    ''' and SaveChanges look up every listed photo with a positive ID in the sort-order dictionary,
    ''' so each such ID must be present there.
    ''' </summary>
    Private ReadOnly _lastSavedRecipePhotoIDs As HashSet(Of Integer)
    Private ReadOnly _lastSavedRecipePhotoSortOrders As IDictionary(Of Integer, Integer)

    ''' <summary>
    ''' ID of the photo at the top of the list as of the last save, or -1 when there was none.
    ''' SaveChanges compares it with the current top photo to decide whether the thumbnail must be
    ''' rebuilt.
    ''' </summary>
    Private _firstRecipePhotoID As Integer

    ''' <summary>
    ''' Filled once in the constructor with the state at opening; the _lastSaved sets beside them
    ''' are the ones refreshed after each save.
    ''' </summary>
    Private ReadOnly _initialRecipePhotoIDs As HashSet(Of Integer)

    Private ReadOnly _initialCategoryIDs As HashSet(Of Integer)
    Private ReadOnly _lastSavedCategoryIDs As HashSet(Of Integer)

    Private ReadOnly _initialTagIDs As HashSet(Of Integer)
    Private ReadOnly _lastSavedTagIDs As HashSet(Of Integer)

    ''' <summary>
    ''' Backing field for AreUnsavedChanges; set it through the property so the Apply button stays
    ''' in step.
    ''' </summary>
    Private _areUnsavedChanges As Boolean

    ''' <summary>
    ''' Set once any save has run in this session; it becomes the DialogResult even on Cancel, so
    ''' the caller learns that an earlier Apply changed the library.
    ''' </summary>
    Private _madeChanges As Boolean = False

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Takes the recipe to edit; a RecipeID of 0 marks a recipe not yet in the library. Controls
    ''' are filled before any change handler is attached, so loading them does not trigger change
    ''' tracking.
    ''' </summary>
    Public Sub New(ByVal r As Recipe)
        InitializeComponent()

        _recipe = r
        _initialRecipe = r.Clone()

        NameTextBox.Text = _recipe.Name
        DescriptionTextBox.Text = _recipe.Description
        IngredientsTextBox.Text = _recipe.Ingredients
        DirectionsTextBox.Text = _recipe.Directions
        VariationsTextBox.Text = _recipe.Variations
        NotesTextBox.Text = _recipe.Notes

        CookbookComboBox.Text = _recipe.Cookbook
        WebsiteTextBox.Text = _recipe.Website
        WebAddressTextBox.Text = _recipe.WebAddress
        SourceTextBox.Text = _recipe.Source
        AuthorTextBox.Text = _recipe.Author

        YieldTextBox.Text = _recipe.Yield
        ServingsBox.Value = _recipe.Servings
        PreparationTimeBox.Value = _recipe.PreparationTime
        CookingTimeBox.Value = _recipe.CookingTime
        InactiveTimeBox.Value = _recipe.InactiveTime
        TotalTimeBox.Value = _recipe.TotalTime

        _currentCategoryIDs = New HashSet(Of Integer)
        _currentTagIDs = New HashSet(Of Integer)

        _photosToDelete = New List(Of RecipePhoto)
        _initialRecipePhotoIDs = New HashSet(Of Integer)
        _lastSavedRecipePhotoIDs = New HashSet(Of Integer)
        _lastSavedRecipePhotoSortOrders = New Dictionary(Of Integer, Integer)


        _initialCategoryIDs = New HashSet(Of Integer)
        _lastSavedCategoryIDs = New HashSet(Of Integer)

        _initialTagIDs = New HashSet(Of Integer)
        _lastSavedTagIDs = New HashSet(Of Integer)

        MyBreadcrumbPanel.Children.Clear()
        PhotoListBox.Items.Clear()

        ' A new recipe has no saved categories, tags or photos to load, and it counts as unsaved
        ' from the start so that Apply is enabled at once.
        If r.RecipeID = 0 Then
            _firstRecipePhotoID = -1
            AreUnsavedChanges = True
            AddNoCategoriesMessage()
        Else
            ' A saved recipe opens with nothing to apply until the user edits something.
            AreUnsavedChanges = False

            ' Add Categories
            _currentCategoryIDs.UnionWith(Recipe.RecipeCategories(r.RecipeID))
            ' Each category ID goes into the current, initial and last-saved sets, so all three
            ' start out equal and no category change is reported.
            For Each categoryID In _currentCategoryIDs
                _initialCategoryIDs.Add(categoryID)
                _lastSavedCategoryIDs.Add(categoryID)
                ' A breadcrumb's index is its position in the panel, taken from the child count
                ' before it is added. The -1 marks the tag slot as unused, and tag crumbs below
                ' use -1 for the category slot instead.
                Dim crumb = New SearchFilterBreadcrumb(MyBreadcrumbPanel.Children.Count, categoryID, -1) With {.Margin = New Thickness(0, 0, 0, 4)}
                MyBreadcrumbPanel.Children.Add(crumb)
            Next

            ' Add Tags
            _currentTagIDs.UnionWith(Recipe.RecipeTags(r.RecipeID))
            For Each tagID In _currentTagIDs
                _initialTagIDs.Add(tagID)
                _lastSavedTagIDs.Add(tagID)
                Dim crumb = New SearchFilterBreadcrumb(MyBreadcrumbPanel.Children.Count, -1, tagID) With {.Margin = New Thickness(0, 0, 0, 4)}
                MyBreadcrumbPanel.Children.Add(crumb)
            Next

            ' If no categories were added (probably because there are no categories in the library),
            ' tell the user how to add categories
            If _currentCategoryIDs.Count + _currentTagIDs.Count = 0 Then AddNoCategoriesMessage()

            ' Add Photos

            Dim photos = RecipePhoto.FindAllByRecipeID(_recipe.RecipeID)
            ' Stays -1 when the recipe has no photos; otherwise it becomes the ID of the first
            ' photo loaded.
            _firstRecipePhotoID = -1
            ' Photos are added in the order FindAllByRecipeID returns them, which sets the list
            ' order and the one-based sort orders checked later.
            For i = 0 To photos.Count - 1
                Dim rp = photos(i)
                ' The first photo loaded is the one the current thumbnail is taken to come from.
                If i = 0 Then _firstRecipePhotoID = rp.RecipePhotoID
                Dim ib As ImageSource = Nothing
                Try
                    ' Load failures are reported one photo at a time and the loop moves on to the
                    ' next photo.
                    ib = GetScaledPhoto(My.Application.PhotosPath & rp.Filename)
                Catch ex As ImageFormatNotSupportedException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Image format not supported", My.Application.PhotosPath & rp.Filename)
                Catch ex As Security.SecurityException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "You do not have the required permissions", My.Application.PhotosPath & rp.Filename)
                Catch ex As UnauthorizedAccessException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Unauthorized access", My.Application.PhotosPath & rp.Filename)
                Catch ex As FileNotFoundException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "File not found", My.Application.PhotosPath & rp.Filename)
                Catch ex As DirectoryNotFoundException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Directory not found", My.Application.PhotosPath & rp.Filename)
                Catch ex As PathTooLongException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Path too long", My.Application.PhotosPath & rp.Filename)
                Catch ex As ArgumentException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Path is invalid", My.Application.PhotosPath & rp.Filename)
                Catch ex As NotSupportedException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Path is not supported", My.Application.PhotosPath & rp.Filename)
                Catch ex As IOException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "I/O error", My.Application.PhotosPath & rp.Filename)
                Finally
                    ' Runs in Finally, so a photo that could not be read still gets a list entry,
                    ' with a null Source, and is still tracked. Keeping it in the list keeps the
                    ' photo count equal to the saved count and lets the user remove it.
                    Dim img As New Image With {.Source = ib, .Tag = rp}
                    PhotoListBox.Items.Add(img)

                    ' Dictionary.Add throws on a repeated key, so each photo ID must appear only
                    ' once in what FindAllByRecipeID returns.
                    _initialRecipePhotoIDs.Add(rp.RecipePhotoID)
                    _lastSavedRecipePhotoIDs.Add(rp.RecipePhotoID)
                    _lastSavedRecipePhotoSortOrders.Add(rp.RecipePhotoID, rp.SortOrder)
                End Try
            Next
        End If

        ' ComboBox.Text has no TextChanged event, so changes to Text are watched through its
        ' dependency property for every field, text boxes and combo box alike, all routed to the
        ' same handler.
        Dim dpd As DependencyPropertyDescriptor = DependencyPropertyDescriptor.FromProperty(TextBox.TextProperty, GetType(TextBox))
        dpd.AddValueChanged(NameTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(DescriptionTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(IngredientsTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(DirectionsTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(VariationsTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(NotesTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(WebsiteTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(WebAddressTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(SourceTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(AuthorTextBox, AddressOf AnyTextBox_TextChanged)
        dpd.AddValueChanged(YieldTextBox, AddressOf AnyTextBox_TextChanged)

        dpd = DependencyPropertyDescriptor.FromProperty(ComboBox.TextProperty, GetType(ComboBox))
        dpd.AddValueChanged(CookbookComboBox, AddressOf AnyTextBox_TextChanged)

        ' The number boxes raise ValueChanged, which goes straight into the unsaved-changes check.
        AddHandler ServingsBox.ValueChanged, AddressOf UpdateAreUnsavedChanges
        AddHandler PreparationTimeBox.ValueChanged, AddressOf UpdateAreUnsavedChanges
        AddHandler CookingTimeBox.ValueChanged, AddressOf UpdateAreUnsavedChanges
        AddHandler InactiveTimeBox.ValueChanged, AddressOf UpdateAreUnsavedChanges
        AddHandler TotalTimeBox.ValueChanged, AddressOf UpdateAreUnsavedChanges

        ' Filled last, after all the fields, so the list can select the recipe's cookbook.
        RefreshCookbookComboBox()
    End Sub

    ''' <summary>
    ''' Rebuilds the cookbook list from the sorted keys of Recipe.CookbookRecipes. It runs again
    ''' after each save so that a newly typed cookbook name appears in the list.
    ''' </summary>
    Private Sub RefreshCookbookComboBox()
        CookbookComboBox.Items.Clear()
        Dim cookbooks As List(Of String) = Recipe.CookbookRecipes.Keys.ToList()
        cookbooks.Sort()
        For Each cb In cookbooks
            ' Names that are empty or all spaces are not offered as choices.
            If cb.Trim.Length > 0 Then
                CookbookComboBox.Items.Add(cb)
            End If
            ' Selects the entry that matches the recipe's cookbook exactly, so the combo box shows
            ' the current value.
            If cb = _recipe.Cookbook Then
                CookbookComboBox.SelectedItem = cb
            End If
        Next
    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property Recipe() As Recipe
        Get
            Return _recipe
        End Get
    End Property

    ''' <summary>
    ''' Setting this also enables or disables Apply, so the button state follows every
    ''' recomputation.
    ''' </summary>
    Public Property AreUnsavedChanges() As Boolean
        Get
            Return _areUnsavedChanges
        End Get
        Set(ByVal value As Boolean)
            ApplyButton.IsEnabled = value
            _areUnsavedChanges = value
        End Set
    End Property

#End Region

#Region " Event Handlers "

#Region " General Event Handlers "

    ''' <summary>
    ''' Puts focus in the name field with its text selected, so typing replaces the name at once.
    ''' </summary>
    Private Sub RecipeEditDialog_Loaded()
        NameTextBox.SelectAll()
        NameTextBox.Focus()
    End Sub

    Private Sub AnyTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateAreUnsavedChanges()
    End Sub

    ''' <summary>
    ''' A name that is blank or only spaces is put back to the stored name, so the recipe keeps a
    ''' non-empty name.
    ''' </summary>
    Private Sub NameTextBox_LostFocus()
        If NameTextBox.Text.Trim = "" Then NameTextBox.Text = _recipe.Name
        UpdateAreUnsavedChanges()
    End Sub

    ''' <summary>
    ''' Recomputes whether anything differs from the last saved state. It is called from every edit
    ''' handler, and once more before OK decides whether to save.
    ''' </summary>
    Private Sub UpdateAreUnsavedChanges()
        ' The text fields are compared with the values in _recipe, which after a save is the copy
        ' reloaded from the library. A removed saved photo is caught through _photosToDelete, and
        ' an added one through the count differing from _lastSavedRecipePhotoIDs.
        AreUnsavedChanges = _recipe.RecipeID = 0 _
                            OrElse _photosToDelete.Count > 0 _
                            OrElse _lastSavedRecipePhotoIDs.Count <> PhotoListBox.Items.Count _
                            OrElse _recipe.Name <> NameTextBox.Text _
                            OrElse _recipe.Description <> DescriptionTextBox.Text _
                            OrElse _recipe.Ingredients <> IngredientsTextBox.Text _
                            OrElse _recipe.Directions <> DirectionsTextBox.Text _
                            OrElse _recipe.Variations <> VariationsTextBox.Text _
                            OrElse _recipe.Notes <> NotesTextBox.Text _
                            OrElse _recipe.Cookbook <> CookbookComboBox.Text _
                            OrElse _recipe.Website <> WebsiteTextBox.Text _
                            OrElse _recipe.WebAddress <> WebAddressTextBox.Text _
                            OrElse _recipe.Source <> SourceTextBox.Text _
                            OrElse _recipe.Author <> AuthorTextBox.Text _
                            OrElse Not AreNullableIntegersEqual(_recipe.Servings, ServingsBox.Value) _
                            OrElse _recipe.Yield <> YieldTextBox.Text _
                            OrElse Not AreNullableIntegersEqual(_recipe.PreparationTime, PreparationTimeBox.Value) _
                            OrElse Not AreNullableIntegersEqual(_recipe.CookingTime, CookingTimeBox.Value) _
                            OrElse Not AreNullableIntegersEqual(_recipe.InactiveTime, InactiveTimeBox.Value) _
                            OrElse Not AreNullableIntegersEqual(_recipe.TotalTime, TotalTimeBox.Value) _
                            OrElse Not _currentCategoryIDs.SetEquals(_lastSavedCategoryIDs) _
                            OrElse Not _currentTagIDs.SetEquals(_lastSavedTagIDs) _
                            OrElse HavePhotoSortOrdersChanged()
        ' Checks the following changes. If any are true, areUnsavedChanges should be set to True
        ' If the recipe has not yet been added to the Library
        ' If a photo was removed
        ' If the number of photos has changed
        ' If the name has changed
        ' If any other text fields have changed
        ' If the cookbook name has changed
        ' If the serving size has changed
        ' If the times have changed
        ' If a category has been added or removed
        ' If a tag has been added or removed
        ' If the order of photos has changed
    End Sub

    ''' <summary>
    ''' Two empty values count as equal, and an empty value never equals a number. For example,
    ''' Nothing and 0 give False, while 5 and 5 give True.
    ''' </summary>
    Private Function AreNullableIntegersEqual(ByVal i1 As Integer?, ByVal i2 As Integer?) As Boolean
        If i1.HasValue = False AndAlso i2.HasValue = False Then Return True
        If i1.HasValue AndAlso i2.HasValue AndAlso i1.Value = i2.Value Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Photos with an ID of 0 were added in this session and have no saved sort order; their
    ''' addition is already caught by the photo count.
    ''' </summary>
    Private Function HavePhotoSortOrdersChanged() As Boolean
        For Each img As Image In PhotoListBox.Items
            Dim rp = DirectCast(img.Tag, RecipePhoto)
            ' Throws if a saved photo's ID is missing from the dictionary, which the constructor
            ' and SaveChanges prevent by recording every saved photo.
            If rp.RecipePhotoID > 0 AndAlso rp.SortOrder <> _lastSavedRecipePhotoSortOrders(rp.RecipePhotoID) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Empty times count as zero; for example, preparation 15, no cooking time and inactive 30 give
    ''' a total of 45.
    ''' </summary>
    Private Sub UpdateTotalTime()
        TotalTimeBox.Value = (If(PreparationTimeBox.Value, 0) + If(CookingTimeBox.Value, 0)) + If(InactiveTimeBox.Value, 0)
    End Sub

    ''' <summary>
    ''' Returns one more than the largest sort order in the list, with the running maximum starting
    ''' at 1. An empty list gives 2, and sort orders 3 and 5 give 6.
    ''' </summary>
    Private Function GetNextPhotoSortOrder() As Integer
        Dim maxSortOrder As Integer = 1
        For Each photoImage As Image In PhotoListBox.Items
            maxSortOrder = Math.Max(DirectCast(photoImage.Tag, RecipePhoto).SortOrder, maxSortOrder)
        Next
        Return maxSortOrder + 1 ' order is one-based, not zero-based
    End Function

#End Region

#Region " Paste "

    ''' <summary>
    ''' Paste is offered when the clipboard holds either an image or a list of dropped files, the
    ''' two cases PasteExecuted handles.
    ''' </summary>
    Private Sub PasteCanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Clipboard.ContainsImage Or Clipboard.ContainsFileDropList()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A clipboard image takes priority over a file list when both are present.
    ''' </summary>
    Private Sub PasteExecuted()
        If Clipboard.ContainsImage() Then
            Mouse.SetCursor(Cursors.Wait)

            ' Add Photo from Clipboard
            Dim filename As String = System.Guid.NewGuid().ToString() & ".jpg"
            Try
                ' Writes the full image as a JPEG under a new GUID name in the photos folder and
                ' shows an 80-pixel preview of it.
                Dim img = New Image With {.Source = GetScaledPhotoAndSave(Clipboard.GetImage(), System.IO.Path.Combine(My.Application.PhotosPath, filename))}
                With img
                    ' The new RecipePhoto is given no RecipePhotoID, and the dialog treats photos
                    ' whose ID is 0 as added in this session; they are inserted on save or deleted
                    ' from disk if the dialog closes first.
                    .Tag = New RecipePhoto With {.Filename = filename,
                                                 .RecipeID = _recipe.RecipeID,
                                                 .SortOrder = GetNextPhotoSortOrder()}
                    PhotoListBox.Items.Add(img)
                    PhotoListBox.SelectedItem = img
                End With
            Catch ex As Security.SecurityException
                ErrorBox.ShowErrorBox(Me, "You do not have the required permissions", My.Application.PhotosPath & filename)
            Catch ex As UnauthorizedAccessException
                ErrorBox.ShowErrorBox(Me, "Unauthorized access", My.Application.PhotosPath & filename)
            Catch ex As FileNotFoundException
                ErrorBox.ShowErrorBox(Me, "File not found", My.Application.PhotosPath & filename)
            Catch ex As DirectoryNotFoundException
                ErrorBox.ShowErrorBox(Me, "Directory not found", My.Application.PhotosPath & filename)
            Catch ex As PathTooLongException
                ErrorBox.ShowErrorBox(Me, "Path too long", My.Application.PhotosPath & filename)
            Catch ex As ArgumentException
                ErrorBox.ShowErrorBox(Me, "Path is invalid", My.Application.PhotosPath & filename)
            Catch ex As NotSupportedException
                ErrorBox.ShowErrorBox(Me, "Path is not supported", My.Application.PhotosPath & filename)
            Catch ex As IOException
                ErrorBox.ShowErrorBox(Me, "I/O error", My.Application.PhotosPath & filename)
            End Try

            ' Runs even after an error, so the Apply state reflects whatever was actually added.
            UpdateAreUnsavedChanges()

            Mouse.SetCursor(Cursors.Arrow)

        ElseIf Clipboard.ContainsFileDropList() Then

            Mouse.SetCursor(Cursors.Wait)

            ' The selection is cleared first so that AddPhotos, which adds each new photo to the
            ' selection, leaves only the pasted photos selected.
            PhotoListBox.SelectedItem = Nothing
            Dim filenames As New List(Of String)
            For Each fn As String In Clipboard.GetFileDropList()
                filenames.Add(fn)
            Next
            ' Each file on the clipboard is copied into the photos folder in the same way as files
            ' picked with the Add button.
            AddPhotos(filenames)

            UpdateAreUnsavedChanges()

            Mouse.SetCursor(Cursors.Arrow)

        End If

    End Sub

#End Region

#Region " Photo Panel "

    ''' <summary>
    ''' Remove works on any selection, but the move buttons work on one photo at a time, so they are
    ''' enabled only for a single selection that has a neighbour in that direction.
    ''' </summary>
    Private Sub PhotoListBox_SelectionChanged()
        If PhotoListBox.SelectedItems.Count = 0 Then
            RemovePhotoButton.IsEnabled = False
            MoveUpPhotoButton.IsEnabled = False
            MoveDownPhotoButton.IsEnabled = False
        Else
            ' With one photo selected, Move Up is off at index 0 and Move Down is off at the last
            ' index.
            If PhotoListBox.SelectedItems.Count = 1 Then
                RemovePhotoButton.IsEnabled = True
                MoveUpPhotoButton.IsEnabled = PhotoListBox.SelectedIndex > 0
                MoveDownPhotoButton.IsEnabled = PhotoListBox.SelectedIndex < (PhotoListBox.Items.Count - 1)
            Else
                RemovePhotoButton.IsEnabled = True
                MoveUpPhotoButton.IsEnabled = False
                MoveDownPhotoButton.IsEnabled = False
            End If
        End If
    End Sub

    Private Sub MoveUpPhotoButton_Click()
        ' The button is only enabled for a single selected photo that is not at the top, so
        ' upperIndex is never negative. The two photos swap sort orders and the selected item
        ' takes the upper place.
        Dim lowerIndex As Integer = PhotoListBox.SelectedIndex
        Dim upperIndex As Integer = lowerIndex - 1
        Dim lowerImage As Image = DirectCast(PhotoListBox.Items(lowerIndex), Image)
        Dim upperImage As Image = DirectCast(PhotoListBox.Items(upperIndex), Image)
        Dim lowerPhoto = DirectCast(lowerImage.Tag, RecipePhoto)
        Dim upperPhoto = DirectCast(upperImage.Tag, RecipePhoto)
        Dim sortOrder As Integer = lowerPhoto.SortOrder
        lowerPhoto.SortOrder = upperPhoto.SortOrder
        upperPhoto.SortOrder = sortOrder

        PhotoListBox.Items.Remove(lowerImage)
        PhotoListBox.Items.Insert(upperIndex, lowerImage)
        ' The selection has to be set again because removing and reinserting the image drops it
        ' from the selection.
        PhotoListBox.SelectedIndex = upperIndex

        MoveUpPhotoButton.IsEnabled = PhotoListBox.SelectedIndex > 0
        MoveDownPhotoButton.IsEnabled = PhotoListBox.SelectedIndex < (PhotoListBox.Items.Count - 1)

        UpdateAreUnsavedChanges()
    End Sub

    Private Sub MoveDownPhotoButton_Click()
        ' Moving down is done by moving the next item up. Here lowerIndex is the item below the
        ' selection and upperIndex is the selection, so the item below is removed and reinserted
        ' above it, and the selected photo ends up at lowerIndex. Sort orders are swapped, not
        ' renumbered.
        Dim lowerIndex As Integer = PhotoListBox.SelectedIndex + 1
        Dim upperIndex As Integer = lowerIndex - 1
        Dim lowerImage As Image = DirectCast(PhotoListBox.Items(lowerIndex), Image)
        Dim upperImage As Image = DirectCast(PhotoListBox.Items(upperIndex), Image)
        Dim lowerPhoto = DirectCast(lowerImage.Tag, RecipePhoto)
        Dim upperPhoto = DirectCast(upperImage.Tag, RecipePhoto)
        Dim sortOrder As Integer = lowerPhoto.SortOrder
        lowerPhoto.SortOrder = upperPhoto.SortOrder
        upperPhoto.SortOrder = sortOrder

        PhotoListBox.Items.Remove(lowerImage)
        PhotoListBox.Items.Insert(upperIndex, lowerImage)
        ' Reselects the moved photo at its new, lower position, one place below where it was.
        PhotoListBox.SelectedIndex = lowerIndex

        MoveUpPhotoButton.IsEnabled = PhotoListBox.SelectedIndex > 0
        MoveDownPhotoButton.IsEnabled = PhotoListBox.SelectedIndex < (PhotoListBox.Items.Count - 1)

        UpdateAreUnsavedChanges()
    End Sub

    ''' <summary>
    ''' Lets the user pick several image files and copies each one into the photos folder as a new
    ''' photo.
    ''' </summary>
    Private Sub AddPhotoButton_Click()
        Dim dlg = New OpenFileDialog()
        ' Reopens the folder used last if it still exists, and falls back to the user's Pictures
        ' folder otherwise.
        dlg.InitialDirectory = If(_lastDirectory IsNot Nothing AndAlso My.Computer.FileSystem.DirectoryExists(_lastDirectory), _lastDirectory, Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
        dlg.Filter = "Image Files (*.bmp, *.gif, *.jpg, *.png, *.tif, *.tiff)|*.bmp;*.gif;*.jpg;*.png;*.tif;*.tiff|All Files (*.*)|*.*"
        dlg.Multiselect = True
        ' ShowDialog returns a nullable Boolean, and the If treats a dismissed dialog (False or
        ' Nothing) as no selection.
        If dlg.ShowDialog Then
            Mouse.SetCursor(Cursors.Wait)

            PhotoListBox.SelectedItem = Nothing

            AddPhotos(dlg.FileNames)

            UpdateAreUnsavedChanges()

            Mouse.SetCursor(Cursors.Arrow)

            ' Remembers the folder of the first file chosen, for this dialog and for later ones.
            If dlg.FileNames.Count > 0 Then
                _lastDirectory = System.IO.Path.GetDirectoryName(dlg.FileNames(0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each file is handled on its own, so one bad file shows an error and the loop goes on to the
    ''' next. Successfully added photos are appended to the list and added to the selection.
    ''' </summary>
    Private Sub AddPhotos(ByVal filenames As IEnumerable(Of String))
        For Each s As String In filenames
            Dim filename As String = ""
            Dim destFilename As String = ""
            Dim photoImage As Image = Nothing
            Try
                ' The copy gets a fresh GUID name that keeps the source file's extension, so names
                ' in the photos folder cannot clash.
                filename = System.Guid.NewGuid.ToString() & System.IO.Path.GetExtension(s)
                destFilename = System.IO.Path.Combine(My.Application.PhotosPath, filename)
                ' The preview is built before the copy, so a file the decoder rejects throws here
                ' and is not copied into the photos folder.
                photoImage = New Image With {.Source = GetScaledPhoto(s)}
                ' File.Copy is called without overwrite and fails if the destination name already
                ' exists.
                System.IO.File.Copy(s, destFilename)
                With photoImage
                    .Tag = New RecipePhoto With {.Filename = filename,
                                                 .RecipeID = _recipe.RecipeID,
                                                 .SortOrder = GetNextPhotoSortOrder()}
                    PhotoListBox.Items.Add(photoImage)
                    ' Adds to the existing selection instead of replacing it, so a batch of added
                    ' photos ends up selected together.
                    PhotoListBox.SelectedItems.Add(photoImage)
                End With
            Catch ex As ImageFormatNotSupportedException
                ErrorBox.ShowErrorBox(Me, "Image format not supported", s & vbNewLine & destFilename)
            Catch ex As Security.SecurityException
                ErrorBox.ShowErrorBox(Me, "You do not have the required permissions", s & vbNewLine & destFilename)
            Catch ex As UnauthorizedAccessException
                ErrorBox.ShowErrorBox(Me, "Unauthorized access", s & vbNewLine & destFilename)
            Catch ex As FileNotFoundException
                ErrorBox.ShowErrorBox(Me, "File not found", s & vbNewLine & destFilename)
            Catch ex As DirectoryNotFoundException
                ErrorBox.ShowErrorBox(Me, "Directory not found", s & vbNewLine & destFilename)
            Catch ex As PathTooLongException
                ErrorBox.ShowErrorBox(Me, "Path too long", s & vbNewLine & destFilename)
            Catch ex As ArgumentException
                ErrorBox.ShowErrorBox(Me, "Path is invalid", s & vbNewLine & destFilename)
            Catch ex As NotSupportedException
                ErrorBox.ShowErrorBox(Me, "Path is not supported", s & vbNewLine & destFilename)
            Catch ex As IOException
                ErrorBox.ShowErrorBox(Me, "I/O error", s & vbNewLine & destFilename)
            Finally
                If File.Exists(filename) Then
                    Try
                        File.Delete(filename)
                    Catch ex As Exception

                    End Try
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Removes every selected photo. Photos added in this session are deleted from disk at once,
    ''' while saved photos are queued in _photosToDelete until the next save.
    ''' </summary>
    Private Sub RemovePhotoButton_Click()
        Dim index As Integer = PhotoListBox.SelectedIndex

        ' The selected items are copied first, because removing items from the list changes
        ' SelectedItems while it is being walked.
        Dim photosToRemove As New List(Of Image)
        For Each photoImage As Image In PhotoListBox.SelectedItems
            photosToRemove.Add(photoImage)
        Next

        For Each photoImage As Image In photosToRemove

            PhotoListBox.Items.Remove(photoImage)

            Dim photo = DirectCast(photoImage.Tag, RecipePhoto)

            If photo.RecipePhotoID = 0 Then
                ' If the photo was added in this edit session and isn't yet in the library,
                ' remove it from the file system
                Try
                    My.Computer.FileSystem.DeleteFile(My.Application.PhotosPath & photo.Filename)
                Catch ex As Exception

                End Try
            Else
                ' If the photo is present in the library already, flag it to be deleted later
                _photosToDelete.Add(photo)
            End If

        Next

        ' Selects the photo now at the old index, or the last one if the list got shorter. For
        ' example, removing the last of four photos (index 3) selects index 2.
        If PhotoListBox.Items.Count > 0 Then PhotoListBox.SelectedIndex = Math.Min(index, PhotoListBox.Items.Count - 1)

        UpdateAreUnsavedChanges()
    End Sub

    ''' <summary>
    ''' Saves the bitmap as a full-size JPEG at filename and returns a preview that fits in an 80 by
    ''' 80 square with the same aspect ratio. For example, 1600 by 1200 gives 80 by 60.
    ''' </summary>
    Private Function GetScaledPhotoAndSave(ByVal bs As BitmapSource, ByVal filename As String) As ImageSource

        ' Determine scaled width and height
        Dim scaledHeight, scaledWidth, targetSquareLength As Integer
        targetSquareLength = 80
        ' A square image goes to the Else branch and becomes 80 by 80.
        If bs.Width > bs.Height Then
            scaledWidth = targetSquareLength
            scaledHeight = CInt(bs.Height / bs.Width * targetSquareLength)
        Else
            scaledHeight = targetSquareLength
            scaledWidth = CInt(bs.Width / bs.Height * targetSquareLength)
        End If

        ' Save the file
        Dim enc As New JpegBitmapEncoder
        ' File.OpenWrite does not truncate, but the GUID file names used by callers make the file
        ' new.
        enc.Frames.Add(BitmapFrame.Create(bs))
        Using fs = File.OpenWrite(filename)
            enc.Save(fs)
        End Using

        ' Create scaled image
        enc = New JpegBitmapEncoder
        ' A second encoder is needed because the frames of the first one have already been saved
        ' to the file.
        enc.Frames.Add(BitmapFrame.Create(bs))

        ' Place the memory stream in a bitmap image and then close the memory stream
        Dim bi = New BitmapImage()
        Using ms = New MemoryStream()
            enc.Save(ms)
            bi.BeginInit()
            bi.DecodePixelWidth = scaledWidth
            bi.DecodePixelHeight = scaledHeight
            ' OnLoad decodes the whole image during EndInit, so the stream is no longer needed
            ' once the Using block disposes it.
            bi.CacheOption = BitmapCacheOption.OnLoad
            ' The decoder gets its own MemoryStream built from a copy of the encoded bytes.
            bi.StreamSource = New MemoryStream(ms.ToArray())
            bi.EndInit()
            ms.Close()
        End Using

        Return bi
    End Function 'GetScaledPhotoAndSave

    ''' <summary>
    ''' Reads an image file and returns a preview that fits in an 80 by 80 square. It works in two
    ''' passes: a full decode gives the size, then a second decode is done directly at the scaled
    ''' size.
    ''' </summary>
    Private Function GetScaledPhoto(ByVal filename As String) As ImageSource

        ' Determine scaled width and height
        Dim scaledHeight, scaledWidth, targetSquareLength As Integer
        targetSquareLength = 80

        ' The first pass exists only to read the pixel size that the scaled size is computed from.
        Dim bi = New BitmapImage
        Using fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            ' Determine original bitmap size
            Try
                bi.BeginInit()
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.StreamSource = fs
                bi.EndInit()
            Catch ex As NotSupportedException
                ' The decoder's NotSupportedException is turned into
                ' ImageFormatNotSupportedException, which callers catch separately to report an
                ' unsupported format.
                Throw New ImageFormatNotSupportedException()
            End Try

            ' A portrait image of 900 by 1200 comes out as 60 by 80; CInt rounds the fractional
            ' side to the nearest whole number.
            If bi.Width > bi.Height Then
                scaledWidth = targetSquareLength
                scaledHeight = CInt(bi.Height / bi.Width * targetSquareLength)
            Else
                scaledHeight = targetSquareLength
                scaledWidth = CInt(bi.Width / bi.Height * targetSquareLength)
            End If
        End Using

        ' Create scaled image
        bi = New BitmapImage
        ' The file is opened again because the first stream has already been read and disposed.
        Using fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            Try
                bi.BeginInit()
                bi.DecodePixelWidth = scaledWidth
                bi.DecodePixelHeight = scaledHeight
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.StreamSource = fs
                bi.EndInit()
            Catch ex As NotSupportedException
                Throw New ImageFormatNotSupportedException()
            End Try
        End Using

        Return bi
    End Function 'GetScaledPhoto

#End Region

#Region " Search panel "

    ''' <summary>
    ''' Opens the category and tag browser popup and moves focus into it.
    ''' </summary>
    Private Sub SearchOpenButton_Click()
        MyCategoryBrowsePopup.Initialize(True)
        SearchPopup.IsOpen = True
        MyCategoryBrowsePopup.Focus()
    End Sub

    ''' <summary>
    ''' Unchecks the toggle button when the popup closes, so the next click opens the popup again.
    ''' </summary>
    Private Sub SearchPopup_Closed()
        SearchOpenButton.IsChecked = False
    End Sub

    ''' <summary>
    ''' Adds the category chosen in the browser as a new breadcrumb; choosing one that is already
    ''' present only closes the popup.
    ''' </summary>
    Private Sub IncludeCategory(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SearchPopup.IsOpen = False
        Dim cbp = DirectCast(e.OriginalSource, CategoryBrowsePanel)

        ' If the category is already included in this search filter
        ' still close the popup but do
        ' absolutely nothing. Otherwise, add it to the CurrentCategoryIDs collection
        ' and to the UI.

        If _currentCategoryIDs.Contains(cbp.SelectedCategoryID) = False Then

            ' If currently, nothing's filtered
            If _currentCategoryIDs.Count + _currentTagIDs.Count = 0 Then
                ' When both sets are empty, the panel holds only the no-categories message, which
                ' has to go before the first crumb is added.
                MyBreadcrumbPanel.Children.Clear()
            End If
            _currentCategoryIDs.Add(cbp.SelectedCategoryID)

            ' The new crumb's index equals its position, which RemoveCategory relies on.
            Dim crumb = New SearchFilterBreadcrumb(MyBreadcrumbPanel.Children.Count, cbp.SelectedCategoryID, -1) With {.Margin = New Thickness(0, 0, 0, 4)}
            MyBreadcrumbPanel.Children.Add(crumb)

            UpdateAreUnsavedChanges()
        End If
    End Sub

    Private Sub IncludeTag(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SearchPopup.IsOpen = False
        Dim tagBrowsePanel = DirectCast(e.OriginalSource, TagBrowsePanel)

        ' If the tag is already included in this search filter
        ' still close the popup but do
        ' absolutely nothing. Otherwise, add it to the CurrentTagIDs collection
        ' and to the UI.

        If _currentTagIDs.Contains(tagBrowsePanel.SelectedTagID) = False Then

            ' If currently, nothing's filtered
            If _currentCategoryIDs.Count + _currentTagIDs.Count = 0 Then
                MyBreadcrumbPanel.Children.Clear()
            End If
            _currentTagIDs.Add(tagBrowsePanel.SelectedTagID)

            Dim crumb = New SearchFilterBreadcrumb(MyBreadcrumbPanel.Children.Count, -1, tagBrowsePanel.SelectedTagID) With {.Margin = New Thickness(0, 0, 0, 4)}
            MyBreadcrumbPanel.Children.Add(crumb)

            UpdateAreUnsavedChanges()
        End If
    End Sub

    ''' <summary>
    ''' Handles removal of both category and tag breadcrumbs. Every crumb's Index must match its
    ''' position in the panel, because RemoveAt uses it directly.
    ''' </summary>
    Private Sub RemoveCategory(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sfb = DirectCast(e.OriginalSource, SearchFilterBreadcrumb)
        ' First, fix the Index of any breadcrumbs to the "right"
        For i = sfb.Index + 1 To MyBreadcrumbPanel.Children.Count - 1
            Dim crumb = DirectCast(MyBreadcrumbPanel.Children(i), SearchFilterBreadcrumb)
            crumb.Index = crumb.Index - 1
        Next
        ' Then, close the gap by removing the item
        MyBreadcrumbPanel.Children.RemoveAt(sfb.Index)
        ' Tag crumbs carry -1 as their category ID, so a positive category ID identifies a
        ' category crumb.
        If sfb.CategoryID > 0 Then
            _currentCategoryIDs.Remove(sfb.CategoryID)
        Else
            _currentTagIDs.Remove(sfb.TagID)
        End If

        UpdateAreUnsavedChanges()
        ' The hint message returns when the last category or tag has been removed.
        If _currentCategoryIDs.Count + _currentTagIDs.Count = 0 Then AddNoCategoriesMessage()
    End Sub

#End Region

#Region " Capture Box "

    ''' <summary>
    ''' The capture box accepts pasted plain text only.
    ''' </summary>
    Private Sub Capture_PasteCanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Clipboard.ContainsText
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Pastes the clipboard text as plain text at the caret, replacing any selection. Runs of three
    ''' or more line breaks are reduced to two, so at most one blank line stays between paragraphs.
    ''' </summary>
    Private Sub Capture_PasteExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If Clipboard.ContainsText Then
            Dim s = Clipboard.GetText()
            Dim i = 0
            ' Each Replace pass shortens every run by one, so five line breaks take three passes
            ' to become two. The loop is capped at 1000 passes.
            While s.Contains(vbNewLine & vbNewLine & vbNewLine)
                s = s.Replace(vbNewLine & vbNewLine & vbNewLine, vbNewLine & vbNewLine)
                i += 1
                If i = 1000 Then
                    Exit While
                End If
            End While
            ' Clearing the selection first makes the paste replace the selected text instead of
            ' inserting beside it.
            CaptureBox.Selection.Text = ""
            CaptureBox.CaretPosition.InsertTextInRun(s)
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected capture text into a text field and colours the selection so the user can
    ''' see what has been used. An empty selection changes nothing.
    ''' </summary>
    Private Sub PerformCapture(ByVal tb As TextBox, ByVal removeNewLine As Boolean, ByVal fg As System.Windows.Media.Brush, ByVal bg As System.Windows.Media.Brush)
        Dim ts = CaptureBox.Selection
        Dim s = GetCaptureText(ts.Text, removeNewLine)
        If s.Length > 0 Then
            ts.ApplyPropertyValue(TextElement.ForegroundProperty, fg)
            ts.ApplyPropertyValue(TextElement.BackgroundProperty, bg)
            tb.Text = s
            ' Moves the caret to the end of the text so the field shows the end of the captured
            ' text.
            tb.CaretIndex = tb.Text.Length
        End If
    End Sub

    ''' <summary>
    ''' Same as the text box version, for the cookbook combo box, whose editable text is set
    ''' directly.
    ''' </summary>
    Private Sub PerformCapture(ByVal cb As ComboBox, ByVal removeNewLine As Boolean, ByVal fg As System.Windows.Media.Brush, ByVal bg As System.Windows.Media.Brush)
        Dim ts = CaptureBox.Selection
        Dim s = GetCaptureText(ts.Text, removeNewLine)
        If s.Length > 0 Then
            ts.ApplyPropertyValue(TextElement.ForegroundProperty, fg)
            ts.ApplyPropertyValue(TextElement.BackgroundProperty, bg)
            cb.Text = s
        End If
    End Sub

    ''' <summary>
    ''' Takes the servings count from the selected text with the word serving or servings removed
    ''' from the end.
    ''' </summary>
    Private Sub PerformServingsCapture(ByVal wnb As WholeNumberBox, ByVal fg As Brush, ByVal bg As Brush)
        Dim ts = CaptureBox.Selection
        Dim s = GetCaptureText(ts.Text, True)

        ' In an effort to match whole number characters that are next to non-whole number characters,
        ' instead of trying to match just the digit characters, we are going to match "words" separated by
        ' spaces (for now, it will be sufficient to do this)
        If s.EndsWith("serving") Then s = s.Substring(0, s.Length - 7).Trim
        ' Checked after the singular form, so text ending in servings is handled here, because it
        ' does not end with serving.
        If s.EndsWith("servings") Then s = s.Substring(0, s.Length - 8).Trim
        ' Splitting on spaces, hyphens and dots makes "Serves 4-6" give Serves, 4 and 6. Each word
        ' that parses overwrites the value, so the last number wins, here 6.
        Dim words = s.Split(New Char() {" "c, "-"c, "."c})
        Dim servings As Integer
        ' If no word parses as a whole number, neither the box nor the selection colour changes.
        For Each w In words
            If Integer.TryParse(w, servings) Then
                ts.ApplyPropertyValue(TextElement.ForegroundProperty, fg)
                ts.ApplyPropertyValue(TextElement.BackgroundProperty, bg)
                wnb.Value = servings
            End If
        Next
    End Sub

    ''' <summary>
    ''' Time version: the box and the selection colour change only when Time.TryParseTime accepts
    ''' the cleaned text.
    ''' </summary>
    Private Sub PerformCapture(ByVal tb As TimeBox, ByVal fg As Brush, ByVal bg As Brush)
        Dim t As Integer
        Dim ts = CaptureBox.Selection
        Dim s = GetCaptureText(ts.Text, True)
        ' Line breaks are flattened to spaces before parsing, because the second argument to
        ' GetCaptureText is True.
        If Time.TryParseTime(s, t) Then
            ts.ApplyPropertyValue(TextElement.ForegroundProperty, fg)
            ts.ApplyPropertyValue(TextElement.BackgroundProperty, bg)
            tb.Value = t

        End If
    End Sub

    ''' <summary>
    ''' Normalizes captured text. For example, a tab b, three line breaks, c becomes "a b" and "c"
    ''' separated by one break, and becomes "a b c" when removeNewLine is True.
    ''' </summary>
    Private Function GetCaptureText(ByVal t As String, ByVal removeNewLine As Boolean) As String
        ' Replace tabs with spaces
        Dim s = t.Replace(vbTab, " ")
        ' Collapse consecutive new lines into one
        Dim i = 0
        ' Each pass halves the runs of doubled line breaks, and the loop stops after 1000 passes
        ' at most.
        While s.Contains(vbNewLine & vbNewLine)
            s = s.Replace(vbNewLine & vbNewLine, vbNewLine)
            i += 1
            If i = 1000 Then
                Exit While
            End If
        End While
        ' Remove any remaining new lines if necessary
        If removeNewLine Then s = s.Replace(vbNewLine, " ")
        ' And remove those extra spaces
        s = s.Trim
        Return s
    End Function

    ''' <summary>
    ''' Each capture command pairs a field with its own highlight colour. Single-line fields pass
    ''' True so that line breaks become spaces, and multi-line fields keep them.
    ''' </summary>
    Private Sub Capture_SetName()
        PerformCapture(NameTextBox, True, Brushes.White, New SolidColorBrush(Color.FromRgb(146, 0, 0)))
    End Sub

    Private Sub Capture_SetDescription()
        PerformCapture(DescriptionTextBox, False, Brushes.White, New SolidColorBrush(Color.FromRgb(146, 73, 0)))
    End Sub

    Private Sub Capture_SetIngredients()
        PerformCapture(IngredientsTextBox, False, Brushes.White, New SolidColorBrush(Color.FromRgb(204, 95, 0)))
    End Sub

    Private Sub Capture_SetDirections()
        PerformCapture(DirectionsTextBox, False, Brushes.Black, New SolidColorBrush(Color.FromRgb(33, 216, 30)))
    End Sub

    Private Sub Capture_SetVariations()
        PerformCapture(VariationsTextBox, False, Brushes.Black, New SolidColorBrush(Color.FromRgb(157, 252, 63)))
    End Sub

    Private Sub Capture_SetNotes()
        PerformCapture(NotesTextBox, False, Brushes.Black, New SolidColorBrush(Color.FromRgb(255, 255, 127)))
    End Sub

    Private Sub Capture_SetCookbook()
        PerformCapture(CookbookComboBox, True, Brushes.White, New SolidColorBrush(Color.FromRgb(73, 0, 146)))
    End Sub

    Private Sub Capture_SetSource()
        PerformCapture(SourceTextBox, True, Brushes.White, New SolidColorBrush(Color.FromRgb(0, 109, 219)))
    End Sub

    Private Sub Capture_SetAuthor()
        PerformCapture(AuthorTextBox, True, Brushes.White, New SolidColorBrush(Color.FromRgb(182, 109, 255)))
    End Sub

    Private Sub Capture_SetWebsite()
        PerformCapture(WebsiteTextBox, True, Brushes.White, New SolidColorBrush(Color.FromRgb(109, 182, 255)))
    End Sub

    Private Sub Capture_SetWebAddress()
        PerformCapture(WebAddressTextBox, True, Brushes.Black, New SolidColorBrush(Color.FromRgb(182, 219, 255)))
    End Sub

    Private Sub Capture_SetServings()
        PerformServingsCapture(ServingsBox, Brushes.Black, New SolidColorBrush(Color.FromRgb(255, 109, 182)))
    End Sub

    Private Sub Capture_SetYield()
        PerformCapture(YieldTextBox, True, Brushes.Black, New SolidColorBrush(Color.FromRgb(255, 182, 219)))
    End Sub

    ''' <summary>
    ''' The time fields use the TimeBox overload, which parses the text as a duration instead of
    ''' copying it.
    ''' </summary>
    Private Sub Capture_SetPreparationTime()
        PerformCapture(PreparationTimeBox, Brushes.White, New SolidColorBrush(Color.FromRgb(0, 0, 0)))
    End Sub

    Private Sub Capture_SetCookingTime()
        PerformCapture(CookingTimeBox, Brushes.White, New SolidColorBrush(Color.FromRgb(0, 64, 64)))
    End Sub

    Private Sub Capture_SetInactiveTime()
        PerformCapture(InactiveTimeBox, Brushes.White, New SolidColorBrush(Color.FromRgb(0, 128, 128)))
    End Sub

    Private Sub Capture_SetTotalTime()
        PerformCapture(TotalTimeBox, Brushes.White, New SolidColorBrush(Color.FromRgb(0, 192, 192)))
    End Sub

#End Region

#Region " Buttons "

    ''' <summary>
    ''' Recomputes first, so an edit made just before OK is saved too.
    ''' </summary>
    Private Sub OKButton_Click()
        UpdateAreUnsavedChanges()
        If AreUnsavedChanges Then
            SaveChanges()
            _madeChanges = True
        End If
        ' True if this click or an earlier Apply saved something, which tells the caller to
        ' refresh.
        DialogResult = _madeChanges
        Close()
    End Sub

    ''' <summary>
    ''' Unapplied edits are dropped, but earlier Apply saves still set the result to True.
    ''' </summary>
    Private Sub CancelButton_Click()
        DialogResult = _madeChanges
        Close()
    End Sub

    ''' <summary>
    ''' After a save, the list items carry the reloaded photos with their real IDs, so only photos
    ''' added since the last save still have ID 0 and have their files deleted here.
    ''' </summary>
    Private Sub RecipeEditDialog_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        For Each photoImage As Image In PhotoListBox.Items
            Dim photo = DirectCast(photoImage.Tag, RecipePhoto)
            If photo.RecipePhotoID = 0 Then
                ' If the photo was added in this edit session and isn't in the library,
                ' remove it from the file system
                My.Computer.FileSystem.DeleteFile(My.Application.PhotosPath & photo.Filename)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves without closing, then disables Apply until the next edit.
    ''' </summary>
    Private Sub ApplyButton_Click()
        SaveChanges()
        _madeChanges = True
        AreUnsavedChanges = False
    End Sub

#End Region

#Region " Save Changes code "

    ''' <summary>
    ''' Copies the controls into the recipe and builds commands only for what differs from the last
    ''' saved state. It then runs them as one undoable, transactional edit and reloads the result as
    ''' the new baseline. Photos added in this session are inserted, moved photos get new sort
    ''' orders, queued photos are deleted, and the thumbnail is rebuilt when the top photo changes.
    ''' </summary>
    Private Sub SaveChanges()

        Dim recipeID As Integer = _recipe.RecipeID
        Dim isNew As Boolean = recipeID = 0

        Dim newMainPhotoID As Integer = -1

        ' The recipe fields must be set before the recipe is handed to the edit command below.
        UpdateFields()

        Dim commands As New List(Of IRecipeEditCommand)

        ' The full set of current IDs is passed, not the added and removed ones, so each command
        ' receives the complete new state.
        If _lastSavedCategoryIDs.SetEquals(_currentCategoryIDs) = False Then
            commands.Add(New RecipeCategoriesEditCommand(recipeID, _currentCategoryIDs))
        End If

        If _lastSavedTagIDs.SetEquals(_currentTagIDs) = False Then
            commands.Add(New RecipeTagsEditCommand(recipeID, _currentTagIDs))
        End If

        ' Item 0 in the list is the main photo, whose ID is compared below with
        ' _firstRecipePhotoID.
        For i As Integer = 0 To PhotoListBox.Items.Count - 1
            Dim photoImage As Image = DirectCast(PhotoListBox.Items(i), Image)
            Dim photo As RecipePhoto = DirectCast(photoImage.Tag, RecipePhoto)
            If i = 0 Then newMainPhotoID = photo.RecipePhotoID

            ' An unsaved photo gets the recipe's ID before it is inserted.
            If photo.RecipePhotoID = 0 Then
                photo.RecipeID = recipeID
                commands.Add(New AddRecipePhotoEditCommand(photo))
            ElseIf photo.SortOrder <> _lastSavedRecipePhotoSortOrders(photo.RecipePhotoID) Then
                commands.Add(New EditRecipePhotoSortOrderEditCommand(photo.RecipePhotoID, photo.SortOrder))
            End If
        Next

        ' Photos in this queue come from the list with nonzero IDs, so the positive check matches
        ' each saved photo.
        For Each photo In _photosToDelete
            If photo.RecipePhotoID > 0 Then
                commands.Add(New DeleteRecipePhotoEditCommand(photo.RecipePhotoID))
            End If
        Next

        ' A new photo moved to the top has ID 0, which differs from any saved ID and from -1, so
        ' it too triggers a new thumbnail.
        If _firstRecipePhotoID <> newMainPhotoID Then
            ' An empty list clears the recipe's thumbnail.
            If PhotoListBox.Items.Count = 0 Then
                commands.Add(New EditRecipeThumbnailEditCommand(recipeID, Nothing))
            Else
                Dim photoImage As Image = DirectCast(PhotoListBox.Items(0), Image)
                Dim photo As RecipePhoto = DirectCast(photoImage.Tag, RecipePhoto)
                Dim sourcePath As String = IO.Path.Combine(My.Application.PhotosPath, photo.Filename)
                Dim destFilename As String = System.Guid.NewGuid.ToString & ".jpg"
                ' The thumbnail is written under a new GUID name in the Temp subfolder of the
                ' library's Thumbnails folder, and the edit command receives that name.
                Dim destPath As String = IO.Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", "Temp", destFilename)

                ' Generated now, before the commands run, so the file already exists when the
                ' thumbnail command points to it.
                My.Application.ThumbnailGenerator.Save(sourcePath, destPath)
                commands.Add(New EditRecipeThumbnailEditCommand(recipeID, destFilename))
            End If
        End If

        ' The current top photo becomes the baseline for the next save's comparison.
        _firstRecipePhotoID = newMainPhotoID

        ' The edits are nested: the recipe and its commands are wrapped in a transaction on the
        ' library database labelled "Add" or "Edit" plus the recipe name, and that is wrapped in a
        ' refresh command. Executing the outer command runs them all as one step.
        Dim re = New RecipeEditDialogEditCommand(_recipe, commands)
        Dim tcr = New TransactionalRecipeEditCommand(Common.LibraryDatabase, re, (If(isNew = True, "Add ", "Edit ")) & _recipe.Name)
        Dim rr = New RefreshRecipeEditCommand(tcr)
        ' Executed before it is handed to the undo provider, so the undo list holds only edits
        ' that have already run.
        rr.Execute()
        My.Application.GlobalUndoProvider.AddEditCommand(rr)
        ' Reads the recipe ID back from the executed command; for a new recipe this replaces the 0
        ' used so far.
        recipeID = rr.RecipeID

        ' Reloads the recipe from the library so that later comparisons run against the stored
        ' values.
        _recipe = Recipe.FindByRecipeID(recipeID)

        _lastSavedRecipePhotoIDs.Clear()
        _lastSavedRecipePhotoSortOrders.Clear()
        ' List item i gets the i-th reloaded photo by position, which puts the real IDs of newly
        ' inserted photos on their list entries.
        Dim photos = RecipePhoto.FindAllByRecipeID(recipeID)
        For i = 0 To photos.Count - 1
            ' After this, those photos no longer have ID 0, so the Closed handler does not delete
            ' their files.
            DirectCast(PhotoListBox.Items(i), Image).Tag = photos(i)
            _lastSavedRecipePhotoIDs.Add(photos(i).RecipePhotoID)
            _lastSavedRecipePhotoSortOrders.Add(photos(i).RecipePhotoID, photos(i).SortOrder)
        Next

        ' Resets the baseline: nothing is waiting to be deleted, and the saved categories and tags
        ' now equal the current ones.
        _photosToDelete.Clear()
        _lastSavedCategoryIDs.Clear()
        _lastSavedCategoryIDs.UnionWith(_currentCategoryIDs)
        _lastSavedTagIDs.Clear()
        _lastSavedTagIDs.UnionWith(_currentTagIDs)

        ' Rebuilt so a cookbook name typed in this save appears in the list.
        RefreshCookbookComboBox()
    End Sub

    ''' <summary>
    ''' Copies the controls into the recipe and inserts it directly, without going through the undo
    ''' commands that SaveChanges uses.
    ''' </summary>
    Private Sub InsertRecipe()
        UpdateFields()
        _recipe.Insert()
    End Sub

    ''' <summary>
    ''' Copies the controls into the recipe and updates it directly, without the undo commands that
    ''' SaveChanges uses.
    ''' </summary>
    Private Sub UpdateRecipe()
        UpdateFields()
        _recipe.Update()
    End Sub

    ''' <summary>
    ''' Multi-line fields are stored as typed, and single-line fields are trimmed. A name that is
    ''' blank or only spaces leaves the stored name unchanged.
    ''' </summary>
    Private Sub UpdateFields()
        ' Copy text box values to the recipe
        If NameTextBox.Text.Trim <> "" Then _recipe.Name = NameTextBox.Text.Trim
        _recipe.Description = DescriptionTextBox.Text
        _recipe.Ingredients = IngredientsTextBox.Text
        _recipe.Directions = DirectionsTextBox.Text
        _recipe.Variations = VariationsTextBox.Text
        _recipe.Notes = NotesTextBox.Text

        ' Trimmed, so a cookbook typed with extra spaces matches the existing name in the cookbook
        ' list.
        _recipe.Cookbook = CookbookComboBox.Text.Trim
        _recipe.Website = WebsiteTextBox.Text.Trim
        _recipe.WebAddress = WebAddressTextBox.Text.Trim
        _recipe.Source = SourceTextBox.Text.Trim
        _recipe.Author = AuthorTextBox.Text.Trim

        _recipe.Yield = YieldTextBox.Text.Trim
        _recipe.Servings = ServingsBox.Value

        _recipe.PreparationTime = PreparationTimeBox.Value

        _recipe.CookingTime = CookingTimeBox.Value
        _recipe.InactiveTime = InactiveTimeBox.Value
        _recipe.TotalTime = TotalTimeBox.Value

    End Sub

    ''' <summary>
    ''' Returns Nothing for empty text or text CInt cannot convert. For example, " 7 " gives 7, and
    ''' "" or "abc" gives Nothing.
    ''' </summary>
    Private Function ConvertTimeStringToInteger(ByVal text As String) As Integer?

        If text.Trim.Length > 0 Then
            Try
                ' Any conversion failure is swallowed and falls through to Nothing.
                Return CInt(text.Trim)
            Catch ex As Exception

            End Try
        End If
        Return Nothing
    End Function

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Inserts a degree sign at the caret and moves the caret past it. It does nothing when text is
    ''' selected, and any exception, such as a source that is not a TextBox, is ignored.
    ''' </summary>
    Private Sub InsertDegrees(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Try
            Dim tb = DirectCast(e.OriginalSource, TextBox)
            If tb.SelectionLength = 0 Then
                Dim i = tb.CaretIndex
                tb.Text = tb.Text.Insert(tb.CaretIndex, "°")
                tb.CaretIndex = i + 1
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows a hint in the breadcrumb panel in place of crumbs. IncludeCategory and IncludeTag
    ''' clear it when the first category or tag is added.
    ''' </summary>
    Private Sub AddNoCategoriesMessage()
        With MyBreadcrumbPanel.Children
            .Add(New TextBlock(New Run("Click Categories to add categories to this recipe. Later, you can search for your recipes by category.")) With {.TextWrapping = TextWrapping.Wrap})
        End With
    End Sub

#End Region

End Class
