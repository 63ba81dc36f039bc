' Builds one level of a drill-down list of recipe filters and lets the user include or exclude the
' selected entry. The constructor takes the parent entry, or Nothing for the top level, and
' branches on its Type to build that entry's children. Each child is flagged as expandable and as
' matching or not matching the given recipe IDs. Selecting an entry in the list box stores it,
' shows the Include and Exclude buttons only when it carries a filter, and raises
' SelectedItemChanged. The buttons set the filter's flag and raise AddFilter. Both are bubbling
' routed events, so ancestors can handle them.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports QuabeLix.Utilities
Imports QuabeLix.Database.Library
Imports QuabeLix.Database.Lexicon
Imports QuabeLix.Database.Settings

Public Class FilterPanel

    ''' <summary>
    ''' Bound as the list box's ItemsSource. Each load replaces its whole contents through AddRange
    ''' or AddRangeAndSortAlphabetical.
    ''' </summary>
    Private _filterListItems As New MyObservableCollection(Of FilterListItem)
    ''' <summary>
    ''' Written only by the selection handler, and Nothing after a deselection. The button handlers
    ''' and the SelectedItem property read it.
    ''' </summary>
    Private _selectedItem As FilterListItem

    ''' <summary>
    ''' Both events bubble, so any ancestor element can handle them without a direct reference to
    ''' the panel.
    ''' </summary>
    Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(FilterPanel))
    Public Shared ReadOnly AddFilterEvent As RoutedEvent = EventManager.RegisterRoutedEvent("AddFilter", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(FilterPanel))

    Public ReadOnly Property SelectedItem As FilterListItem
        Get
            Return _selectedItem
        End Get
    End Property

    ''' <summary>
    ''' fli is the entry being expanded, or Nothing for the top level. recipeIDs is used only
    ''' through Overlaps, to mark whether each child matches at least one of those recipes, so it
    ''' must not be Nothing in any branch that calls Overlaps.
    ''' </summary>
    Public Sub New(ByVal fli As FilterListItem, ByVal recipeIDs As HashSet(Of Integer))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FilterListBox.ItemsSource = _filterListItems

        If fli Is Nothing Then

            Dim flis As New List(Of FilterListItem)
            ' Category 0 is passed as the parent, so the top-level categories are the ones
            ' returned by Category.Children(0).
            Me.AddChildCategories(0, recipeIDs, flis)
            Dim hasTagRecipes = False
            ' Stops at the first tag whose recipe set shares an ID with recipeIDs. One match is
            ' enough for the flag.
            For Each kvp In Recipe.TagRecipes
                If recipeIDs.Overlaps(kvp.Value) Then
                    hasTagRecipes = True
                    Exit For
                End If
            Next
            ' The tag header can be expanded only when at least one tag has recipes listed.
            flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TagHeader, "user category", Recipe.TagRecipes.Count > 0, hasTagRecipes, True, Nothing, Nothing))
            flis.Add(New FilterListItem(FilterListItem.FilterListItemType.RecipeDetailsHeader, "recipe details", True, True, True, Nothing, Nothing))
            ' The top level is not sorted. Categories keep their Children order and the two
            ' headers always come last.
            Me.AddRange(flis)
            ' The bottom border is hidden only on the top-level panel.
            Me.BottomBorder.Visibility = Windows.Visibility.Collapsed

        Else

            Select Case fli.Type
                Case FilterListItem.FilterListItemType.Category
                    Dim flis As New List(Of FilterListItem)
                    ' For Category entries, Data holds the category ID that AddCategory stored.
                    Me.AddChildCategories(fli.Data, recipeIDs, flis)
                    Me.AddRangeAndSortAlphabetical(flis)
                Case FilterListItem.FilterListItemType.CookbookHeader
                    Dim flis As New List(Of FilterListItem)
                    For Each kvp In Recipe.CookbookRecipes
                        Dim filter = New ExactCookbookFilter(kvp.Key)
                        ' An empty cookbook key is shown as "(none)", but its filter is still
                        ' built on the empty key, so it matches recipes without a cookbook name.
                        flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Cookbook, If(kvp.Key <> "", kvp.Key, "(none)"), False, recipeIDs.Overlaps(kvp.Value), True, kvp.Key, filter))
                    Next
                    Me.AddRangeAndSortAlphabetical(flis)
                ' Leaf types, here and below, leave the list empty.
                Case FilterListItem.FilterListItemType.Cookbook
                    ' nothing right now
                Case FilterListItem.FilterListItemType.TagHeader
                    Dim flis As New List(Of FilterListItem)
                    For Each kvp In Recipe.TagRecipes
                        Dim filter = New TagFilter(kvp.Key)
                        ' The tag's name is looked up in Tag.Tags by the key from
                        ' Recipe.TagRecipes, so every key there must also exist in Tag.Tags.
                        flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Tag, Database.Library.Tag.Tags(kvp.Key).Name, False, recipeIDs.Overlaps(kvp.Value), True, kvp.Key, filter))
                    Next
                    Me.AddRangeAndSortAlphabetical(flis)
                Case FilterListItem.FilterListItemType.Tag
                Case FilterListItem.FilterListItemType.RecipeDetailsHeader
                    Dim flis As New List(Of FilterListItem)
                    Dim hasCookbookRecipes = False
                    For Each kvp In Recipe.CookbookRecipes
                        If recipeIDs.Overlaps(kvp.Value) Then
                            hasCookbookRecipes = True
                            Exit For
                        End If
                    Next
                    ' The text reads, for example, "3 cookbook(s)". The header can be expanded
                    ' only when the count is above zero.
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.CookbookHeader, Recipe.CookbookRecipes.Count & " cookbook(s)", Recipe.CookbookRecipes.Count > 0, hasCookbookRecipes, True, Nothing, Nothing))
                    ' Data carries the recipe field name. The sub-header level copies it into the
                    ' first half of each Pair.
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsHeader, "servings", True, True, True, "Servings", Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeHeader, "preparation time", True, True, True, "PreparationTime", Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeHeader, "cooking time", True, True, True, "CookingTime", Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeHeader, "inactive time", True, True, True, "InactiveTime", Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeHeader, "total time", True, True, True, "TotalTime", Nothing))

                    ' "is categorized" matches a recipe that has either a category or a tag. Its
                    ' match flag comes from running the filter's GetRecipeIDs now.
                    Dim isCategorizedFilter = New OrFilter("is categorized", New IsCategorizedFilter, New IsTaggedFilter)
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.IsCategorized, "is categorized", True, recipeIDs.Overlaps(isCategorizedFilter.GetRecipeIDs), True, Nothing, isCategorizedFilter))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TrySoon, "try soon", False, recipeIDs.Overlaps(Recipe.TrySoonIDs), True, Nothing, New TrySoonFilter))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Prepared, "prepared", False, recipeIDs.Overlaps(Recipe.PreparedIDs), True, Nothing, New PreparedFilter))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Favorite, "favorite", False, recipeIDs.Overlaps(Recipe.FavoriteIDs), True, Nothing, New FavoriteFilter))
                    ' The photo flag uses the keys of RecipePhotoCount as the set of recipes with
                    ' photos.
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.HasPhoto, "photo", False, recipeIDs.Overlaps(Recipe.RecipePhotoCount.Keys), True, Nothing, New HasPhotoFilter))
                    ' The order is fixed: cookbooks, servings, the four time headers, then the
                    ' flag filters.
                    Me.AddRange(flis)
                Case FilterListItem.FilterListItemType.ServingsHeader
                    Dim flis As New List(Of FilterListItem)

                    ' Each sub-header stores a Pair of the field name and the operator. The text
                    ' is the display symbol, so "≠" carries "<>".
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsSubHeader, "≤", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "<="), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsSubHeader, "≥", True, True, True, New Pair(Of String, String)(fli.Data.ToString, ">="), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsSubHeader, "<", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "<"), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsSubHeader, ">", True, True, True, New Pair(Of String, String)(fli.Data.ToString, ">"), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsSubHeader, "=", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "="), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.ServingsSubHeader, "≠", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "<>"), Nothing))
                    Me.AddRange(flis)
                Case FilterListItem.FilterListItemType.TimeHeader
                    Dim flis As New List(Of FilterListItem)

                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeSubHeader, "≤", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "<="), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeSubHeader, "≥", True, True, True, New Pair(Of String, String)(fli.Data.ToString, ">="), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeSubHeader, "<", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "<"), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeSubHeader, ">", True, True, True, New Pair(Of String, String)(fli.Data.ToString, ">"), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeSubHeader, "=", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "="), Nothing))
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.TimeSubHeader, "≠", True, True, True, New Pair(Of String, String)(fli.Data.ToString, "<>"), Nothing))
                    Me.AddRange(flis)
                Case FilterListItem.FilterListItemType.ServingsSubHeader

                    ' The operator is mapped back to its symbol only to build the filters' display
                    ' text below.
                    Dim pair = DirectCast(fli.Data, Pair(Of String, String))
                    Dim field = pair.First, op = pair.Second
                    Dim type = "servings", subheader = ""

                    Select Case op
                        Case "<="
                            subheader = "≤"
                        Case ">="
                            subheader = "≥"
                        Case ">"
                            subheader = ">"
                        Case "<"
                            subheader = "<"
                        Case "="
                            subheader = "="
                        Case "<>"
                            subheader = "≠"
                    End Select

                    Dim flis As New List(Of FilterListItem)
                    ' For example, field "Servings" with op "<=" and value 4 gives
                    ' WhereFilter("Servings", "<=", 4, "servings ≤ 4"). These entries are always
                    ' marked as matching, without checking recipeIDs, and their last flag is
                    ' False.
                    For Each value In New Integer() {1, 2, 3, 4, 5, 6, 8, 10, 12, 14, 16, 20, 24, 25, 28, 30, 32, 36, 40, 48, 50, 75, 100}
                        Dim filter = New WhereFilter(field, op, value, type & " " & subheader & " " & value)
                        flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Servings, value.ToString, False, True, False, Nothing, filter))
                    Next
                    Me.AddRange(flis)
                Case FilterListItem.FilterListItemType.TimeSubHeader

                    Dim pair = DirectCast(fli.Data, Pair(Of String, String))
                    Dim field = pair.First, op = pair.Second
                    ' type stays empty if the field is not one of the four time fields, and the
                    ' display text then starts with a space.
                    Dim type = "", subheader = ""

                    Select Case field
                        Case "PreparationTime"
                            type = "preparation time"
                        Case "CookingTime"
                            type = "cooking time"
                        Case "InactiveTime"
                            type = "inactive time"
                        Case "TotalTime"
                            type = "total time"
                    End Select

                    Select Case op
                        Case "<="
                            subheader = "≤"
                        Case ">="
                            subheader = "≥"
                        Case ">"
                            subheader = ">"
                        Case "<"
                            subheader = "<"
                        Case "="
                            subheader = "="
                        Case "<>"
                            subheader = "≠"
                    End Select

                    Dim flis As New List(Of FilterListItem)
                    ' The list text follows the user's time format, but the filter's display text
                    ' always uses the raw number. For example, "CookingTime" with ">=" and 90
                    ' gives "cooking time ≥ 90".
                    For Each value In New Integer() {5, 10, 15, 20, 25, 30, 45, 60, 75, 90, 120, 180, 240, 300, 360, 420, 480, 540, 600, 720, 1080, 1440}
                        Dim text = value.ToString
                        ' The setting is read once per value. Any unrecognised format leaves the
                        ' plain number as the list text.
                        Select Case UserSetting.UserSettings("DisplayTimeFormat").TextValue
                            Case "DaysHoursMinutes"
                                text = Time.FormatTime(value, Time.TimeFormat.DaysHoursMinutes)
                            Case "DHrMin"
                                text = Time.FormatTime(value, Time.TimeFormat.DHrMin)
                            Case "Colon"
                                text = Time.FormatTime(value, Time.TimeFormat.Colon)
                        End Select

                        Dim filter = New WhereFilter(field, op, value, type & " " & subheader & " " & value)
                        flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Time, text, False, True, False, Nothing, filter))
                    Next
                    Me.AddRange(flis)
                Case FilterListItem.FilterListItemType.Servings
                    ' nothing right now
                Case FilterListItem.FilterListItemType.Time
                Case FilterListItem.FilterListItemType.HasPhoto
                    ' nothing right now
                Case FilterListItem.FilterListItemType.TrySoon
                    ' nothing right now
                Case FilterListItem.FilterListItemType.Prepared
                    ' nothing right now
                Case FilterListItem.FilterListItemType.Favorite
                    ' nothing right now
                Case FilterListItem.FilterListItemType.IsCategorized
                    Dim flis As New List(Of FilterListItem)

                    ' One entry per top-level category, each filtering on that category ID with
                    ' its own include and exclude wording.
                    For Each categoryID In Category.Children(0)
                        Dim filter = New CategoryFilter(categoryID)
                        filter.IncludeDisplayText = "is categorized by " & Category.Categories(categoryID).Name
                        filter.ExcludeDisplayText = "is not categorized by " & Category.Categories(categoryID).Name
                        flis.Add(New FilterListItem(FilterListItem.FilterListItemType.IsCategorizedBy, "by " & Category.Categories(categoryID).Name, False, recipeIDs.Overlaps(filter.GetRecipeIDs), True, Nothing, filter))
                    Next

                    ' The user-category entry reuses IsTaggedFilter, which is also one half of the
                    ' "is categorized" Or filter.
                    Dim isTaggedFilter = New IsTaggedFilter
                    flis.Add(New FilterListItem(FilterListItem.FilterListItemType.IsCategorizedBy, "by user category", False, recipeIDs.Overlaps(isTaggedFilter.GetRecipeIDs), True, Nothing, isTaggedFilter))

                    Me.AddRange(flis)
                Case FilterListItem.FilterListItemType.IsCategorizedBy
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Appends one entry per direct child of categoryID to flis, in the order Category.Children
    ''' returns them. The caller decides whether to sort.
    ''' </summary>
    Private Sub AddChildCategories(ByVal categoryID As Integer, ByVal recipeIDs As HashSet(Of Integer), ByVal flis As List(Of FilterListItem))

        For Each cid In Category.Children(categoryID)
            Me.AddCategory(cid, recipeIDs, flis)
        Next

    End Sub

    ''' <summary>
    ''' hasChildren looks only at direct children. hasRecipes becomes True at the first ID in
    ''' Category.Descendants whose recipe set in Recipe.CategoryRecipes overlaps recipeIDs. Every
    ''' such ID is looked up with Item.
    ''' </summary>
    Private Sub AddCategory(ByVal categoryID As Integer, ByVal recipeIDs As HashSet(Of Integer), ByVal flis As List(Of FilterListItem))

        Dim hasChildren = Category.Children(categoryID).Count > 0
        Dim hasRecipes = False
        For Each cid In Category.Descendants(categoryID)
            If recipeIDs.Overlaps(Recipe.CategoryRecipes.Item(cid)) Then
                hasRecipes = True
                Exit For
            End If
        Next

        Dim filter As RecipeFilter = Nothing
        ' Categories that are not selectable get no filter. They can still be expanded, but the
        ' selection handler hides both buttons for them.
        If Category.Categories(categoryID).IsSelectable Then
            filter = New CategoryFilter(categoryID)
        End If
        flis.Add(New FilterListItem(FilterListItem.FilterListItemType.Category, Category.Categories(categoryID).Name, hasChildren, hasRecipes, True, categoryID, filter))

    End Sub

    ''' <summary>
    ''' Replaces the list contents in the given order. The BeginEdit and EndEdit calls bracket the
    ''' change and must stay paired if this is edited.
    ''' </summary>
    Private Sub AddRange(ByVal flis As IEnumerable(Of FilterListItem))

        Me._filterListItems.BeginEdit()
        Me._filterListItems.Clear()
        Me._filterListItems.AddRange(flis)
        Me._filterListItems.EndEdit()

    End Sub

    Private Sub AddRangeAndSortAlphabetical(ByVal flis As IEnumerable(Of FilterListItem))

        Me._filterListItems.BeginEdit()
        Me._filterListItems.Clear()
        Me._filterListItems.AddRange(flis)
        ' Sorts by DisplayText in ascending order after the items are added, inside the same edit
        ' bracket.
        Me._filterListItems.Sort(Function(fli) fli.DisplayText, ListSortDirection.Ascending)
        Me._filterListItems.EndEdit()

    End Sub

    ''' <summary>
    ''' Maps the VB event syntax onto the routed event, so both AddHandler and XAML-attached
    ''' handlers go through SelectedItemChangedEvent.
    ''' </summary>
    Public Custom Event SelectedItemChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(SelectedItemChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(SelectedItemChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Carries no payload. Handlers read the panel's SelectedItem.
    ''' </summary>
    Private Sub RaiseSelectedItemChangedEvent()

        Dim e As New RoutedEventArgs(SelectedItemChangedEvent)
        Me.RaiseEvent(e)

    End Sub

    Public Custom Event AddFilter As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(AddFilterEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(AddFilterEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Carries no payload. Handlers read SelectedItem, whose filter has just had its include or
    ''' exclude flag set.
    ''' </summary>
    Private Sub RaiseAddFilterEvent()

        Dim e As New RoutedEventArgs(AddFilterEvent)
        Me.RaiseEvent(e)

    End Sub

    ''' <summary>
    ''' Does nothing unless a selected entry carries a filter. This matches the selection handler
    ''' hiding the buttons in that case.
    ''' </summary>
    Private Sub IncludeButton_Click()

        If _selectedItem IsNot Nothing AndAlso _selectedItem.Filter IsNot Nothing Then
            Me._selectedItem.Filter.IsInclude = True
            RaiseAddFilterEvent()
        End If

    End Sub

    ''' <summary>
    ''' The same guard as Include. IsExclude is set on the filter and AddFilter is raised.
    ''' </summary>
    Private Sub ExcludeButton_Click()

        If _selectedItem IsNot Nothing AndAlso _selectedItem.Filter IsNot Nothing Then
            Me._selectedItem.Filter.IsExclude = True
            RaiseAddFilterEvent()
        End If

    End Sub

    Private Sub FilterListBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        ' On deselection, FilterTextBlock keeps its last text and no SelectedItemChanged event is
        ' raised.
        If FilterListBox.SelectedItem Is Nothing Then

            Me._selectedItem = Nothing
            Me.IncludeButton.Visibility = Windows.Visibility.Collapsed
            Me.ExcludeButton.Visibility = Windows.Visibility.Collapsed

        Else

            ' Assigned from the list box's Object-typed SelectedItem, so every bound item must be
            ' a FilterListItem.
            Me._selectedItem = FilterListBox.SelectedItem
            Me.FilterTextBlock.Text = " " & Me._selectedItem.DisplayText

            If Me._selectedItem.Filter Is Nothing Then
                Me.IncludeButton.Visibility = Windows.Visibility.Collapsed
                Me.ExcludeButton.Visibility = Windows.Visibility.Collapsed
            Else
                Me.IncludeButton.Visibility = Windows.Visibility.Visible
                ' Exclude is also shown only when the entry's ShowExclude flag is set.
                If Me._selectedItem.ShowExclude Then
                    Me.ExcludeButton.Visibility = Windows.Visibility.Visible
                Else
                    Me.ExcludeButton.Visibility = Windows.Visibility.Collapsed
                End If
            End If

            ' Raised only for a non-empty selection, after the buttons and text are updated.
            RaiseSelectedItemChangedEvent()

        End If

    End Sub

    Public Sub SlideOut()

        ' FindResource throws if no resource named "SlideOut" is in scope.
        CType(FindResource("SlideOut"), Storyboard).Begin()

    End Sub

End Class
