' Shows recipe items in a filtered, sorted list box and tracks the selected recipe ID, raising
' SelectedRecipeIDChanged only when that ID actually changes. Initialize must run first: it builds
' the current ID set, fills the backing collection, binds it to the list box, then applies the
' filter. RefreshListBox filters the bound items by _currentRecipeIDs and reselects the stored ID
' if it is still visible.
Imports QuabeLix.Utilities
Imports QuabeLix.Database

Public Class RecipeSelector

    Public Event SelectedRecipeIDChanged()

#Region "fields"
    ''' <summary>
    ''' Starts at -1; ResetAndRefilter treats zero or below as having no selected recipe.
    ''' </summary>
    Private _selectedRecipeID As Integer = -1
    Private _recipeItems As MyObservableCollection(Of RecipeItem)
    ''' <summary>
    ''' IDs that pass every breadcrumb filter; the list box shows only items whose ID is in this
    ''' set.
    ''' </summary>
    Private _currentRecipeIDs As HashSet(Of Integer)
#End Region

#Region "constructor"
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "properties"
    Public ReadOnly Property CurrentRecipeIDs() As HashSet(Of Integer)
        Get
            Return _currentRecipeIDs
        End Get
    End Property
#End Region

#Region "public subs"
    Sub Initialize()

        ' don't fire the selection changed event
        _isLoaded = False

        ' set the template
        SetItemTemplate(Settings.UserSetting.UserSettings("RecipeListItemTemplate").TextValue)

        ' The set must exist before RefreshListBox installs the filter predicate that reads it.
        ResetCurrentRecipeIDs()
        _recipeItems = New MyObservableCollection(Of RecipeItem)
        ResetRecipeItems()
        MyListBox.ItemsSource = _recipeItems

        RefreshListBox()

        _isLoaded = True

    End Sub
    Sub SetItemTemplate(key As String)

        MyListBox.ItemTemplate = Resources(key)

    End Sub

#End Region

#Region "private subs"
    Private Sub RefreshListBox()
        ' Assigning the filter makes the view re-check every item, so this must run after each
        ' change to _currentRecipeIDs.
        MyListBox.Items.Filter = Function(ri As Object) _currentRecipeIDs.Contains(CType(ri, RecipeItem).RecipeID)
        TrySelectSelectedRecipeIDInListBox()
    End Sub
#End Region

#Region "selection"

    Property SelectedIndex As Integer
        Get
            Return MyListBox.SelectedIndex
        End Get
        Set(value As Integer)
            MyListBox.SelectedIndex = value
            ' The stored ID follows the item the list box actually selected.
            Dim selectedID = CType(MyListBox.SelectedItem, RecipeItem).RecipeID
            If _selectedRecipeID <> selectedID Then
                _selectedRecipeID = selectedID
                RaiseEvent SelectedRecipeIDChanged()
            End If
            MyListBox.ScrollIntoView(MyListBox.SelectedItem)
        End Set
    End Property

    ReadOnly Property SelectedRecipeID As Integer
        Get
            Return _selectedRecipeID
        End Get
    End Property

    ReadOnly Property Count As Integer
        Get
            ' Counts only the items that pass the filter, not the whole collection.
            Return MyListBox.Items.Count
        End Get
    End Property

    Sub TrySelectRecipeID(recipeID As Integer)
        For index = 0 To MyListBox.Items.Count - 1
            If CType(MyListBox.Items(index), RecipeItem).RecipeID = recipeID Then
                SelectedIndex = index
                Exit For
            End If
        Next
    End Sub
    Sub TrySelectFirst()

        If MyListBox.Items.Count > 0 Then
            SelectedIndex = 0
        End If

    End Sub
    Sub SelectRecipeID(recipeID As Integer)

        ' Clears the selection first so no stale item stays highlighted when the ID is not
        ' visible.
        MyListBox.SelectedIndex = -1
        For index = 0 To MyListBox.Items.Count - 1
            If CType(MyListBox.Items(index), RecipeItem).RecipeID = recipeID Then
                SelectedIndex = index
                Exit Sub
            End If
        Next

        ' Reached only when the ID is not in the filtered view; it is stored anyway, so -1 leaves
        ' nothing selected.
        If recipeID <> _selectedRecipeID Then
            _selectedRecipeID = recipeID
            RaiseEvent SelectedRecipeIDChanged()
        End If

    End Sub

    Private Sub MyListBox_SelectionChanged()

        ' SelectedItem is Nothing when the selected item is filtered out or the selection is
        ' cleared; the stored ID is kept so it can be reselected later.
        If MyListBox.SelectedItem IsNot Nothing Then
            Dim selectedID As Integer = CType(MyListBox.SelectedItem, RecipeItem).RecipeID
            If _selectedRecipeID <> selectedID Then
                _selectedRecipeID = selectedID
                RaiseEvent SelectedRecipeIDChanged()
            End If
        End If

    End Sub

    Sub UpdateFavoriteVisibility(recipeID As Integer)
        For Each ri As RecipeItem In MyListBox.Items
            If ri.RecipeID = recipeID Then
                ' Lets the item's template re-read FavoriteVisibility without rebuilding the list.
                ri.NotifyPropertyChanged("FavoriteVisibility")
                Exit Sub
            End If
        Next
    End Sub

    Private Sub TrySelectSelectedRecipeIDInListBox()
        For index = 0 To MyListBox.Items.Count - 1
            If CType(MyListBox.Items(index), RecipeItem).RecipeID = _selectedRecipeID Then
                SelectedIndex = index
                Exit For
            End If
        Next
    End Sub

#End Region

End Class
