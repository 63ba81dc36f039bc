Imports System.Windows.Controls
Imports QuabeLix.Utilities
Imports QuabeLix.Database

Partial Public Class RecipeSelector
    Inherits UserControl

#Region "data"
    ''' <summary>
    ''' used to determine when to act on selection change property event
    ''' </summary>
    ''' <remarks></remarks>
    Private _isLoaded As Boolean = False
#End Region

#Region "public subs reset or update"

    ''' <summary>
    ''' repopulates _recipeItems using recipes.recipeIDs
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetRecipeItems()

        ' note: sorting here so we can make the itemssource type MyObservableCollection(of RecipeItem) to prevent problems
        _recipeItems.BeginEdit()
        _recipeItems.Clear()
        For Each recipeID In Library.Recipe.RecipeIDs
            _recipeItems.Add(New RecipeItem(recipeID))
        Next
        ' Deleted recipes are loaded too, but the current set starts from
        ' Library.Recipe.RecipeIDs only.
        For Each recipeID In Library.Recipe.DeletedIDs
            _recipeItems.Add(New RecipeItem(recipeID))
        Next
        ' This sorts once after all adds, between BeginEdit and EndEdit.
        _recipeItems.Sort(Function(ri) ri.Name, ComponentModel.ListSortDirection.Ascending)
        _recipeItems.EndEdit()

    End Sub

    ''' <summary>
    ''' populates filtered recipeitems to _recipeitems
    ''' sorts _recipeitems
    ''' resets and refilters the listbox
    ''' </summary>
    ''' <param name="recipeID"></param>
    ''' <remarks></remarks>
    Sub AddRecipeItem(recipeID As Integer)

        ' add to filtered recipe items
        _recipeItems.InsertSortedAscending(Function(ri) ri.Name, New RecipeItem(recipeID))

        ' update items in list box
        ResetCurrentRecipeIDs()
        RefreshListBox()

    End Sub

    ''' <summary>
    ''' populates filtered recipeitems to _recipeitems
    ''' sorts _recipeitems
    ''' resets and refilters the listbox
    ''' </summary>
    ''' <param name="recipeIDs"></param>
    ''' <remarks></remarks>
    Sub AddRecipeItems(recipeIDs As IEnumerable(Of Integer))

        _recipeItems.BeginEdit()
        For Each recipeID In recipeIDs
            ' Each insert keeps name order, so no full sort is needed.
            _recipeItems.InsertSortedAscending(Function(ri) ri.Name, New RecipeItem(recipeID))
        Next
        _recipeItems.EndEdit()

        ' The set is rebuilt so new IDs can pass the filters.
        ResetCurrentRecipeIDs()
        RefreshListBox()

    End Sub

    ''' <summary>
    ''' calls ResetcurrentRecipeIDs() and RefreshListBox()
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ResetAndRefilter() ' from ItemsChanged()

        ' save selected index
        Dim index = SelectedIndex

        ' set current ids
        ResetCurrentRecipeIDs()


        ' refresh listbox from recipe items
        RefreshListBox()

        ' The selected recipe has left the library and is no longer shown, so move the
        ' selection to a nearby row. Example: index 7 with 5 rows left gives min(7, 4) = 4.
        ' With no selection (-1), this branch is skipped.
        If (_selectedRecipeID > 0) AndAlso
           (Not Library.Recipe.RecipeIDs.Contains(_selectedRecipeID)) AndAlso
           (SelectedIndex < 0) Then

            ' if there are still items left in the list
            If Count > 0 Then

                ' select item that's as close as we can get
                ' to the index it was before the filter
                SelectedIndex = Math.Max(Math.Min(index, Count - 1), 0)
            Else

                ' No rows remain, so clear the selection and notify listeners.
                SelectRecipeID(-1)

            End If

        Else

            ' The selected recipe still exists but is filtered out. Its ID is kept so it can
            ' return when filters loosen.
            If (_currentRecipeIDs.Contains(_selectedRecipeID) = False) AndAlso (Count > 0) Then

                ' make sure first item is scrolled to top of listbox
                MyListBox.ScrollIntoView(MyListBox.Items(0))

            End If

        End If

    End Sub

    Public Sub ResetCurrentRecipeIDs()

        ' reset current recipe IDs using filters and existing recipeIDs
        Dim currentIDs As New HashSet(Of Integer)
        currentIDs.UnionWith(Library.Recipe.RecipeIDs)

        ' update currentIDs using filters
        ' removes breadcrumb if the filter expression is no longer valid
        For index = BreadcrumbPanel.Children.Count - 1 To 0 Step -1

            Dim sfb = CType(BreadcrumbPanel.Children(index), SearchFilterBreadcrumb)
            If sfb.Filter.IsValid = False Then
                RemoveSearchFilter(sfb)
            End If

        Next

        ' update the lock filters
        ' apply all filters in breadcrumbpanel
        ' note: these filters are to each individual recipe, so i can put the locks anywhere
        For Each sfb As SearchFilterBreadcrumb In BreadcrumbPanel.Children
            sfb.Refresh()
            ' Every filter works on the same set in breadcrumb order.
            sfb.Filter.Apply(currentIDs)
        Next

        ' The finished set is assigned only at the end, so the list filter never sees a partly
        ' filtered set.
        _currentRecipeIDs = currentIDs

    End Sub

#End Region

End Class
