''' <summary>
''' implements SearchFilterPopup
''' search filter breadcrumbs
''' </summary>
''' <remarks></remarks>
Imports QuabeLix.Database
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Partial Public Class RecipeSelector
    Inherits UserControl


#Region "private subs"

#Region "event handlers"

#Region "private subs handle ui"

    Private Sub SearchOpenButton_Click()

        ' flip visibility
        SearchCloseButton.Visibility = Windows.Visibility.Visible
        SearchOpenButton.Visibility = Windows.Visibility.Collapsed
        ' The popup is handed the IDs that pass the current filters.
        MySearchFilterPopup.Initialize(_currentRecipeIDs)
        ' Example: a 180-wide search border still gives a 231-wide column; a 300-wide one
        ' gives 300.
        MySearchFilterPopup.MainFilterColumn.Width = New GridLength(Math.Max(SearchBorder.ActualWidth, 231))
        SearchPopup.IsOpen = True

    End Sub
    Private Sub SearchCloseButton_Click()

        SearchPopup.IsOpen = False
        SearchCloseButton.Visibility = Windows.Visibility.Collapsed
        SearchOpenButton.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' With StaysOpen False, an outside click closes the popup, and this restores the open
    ''' button.
    ''' </summary>
    Private Sub SearchPopup_Closed()
        SearchCloseButton_Click()
    End Sub
    Private Sub MySearchFilterPopup_SearchOnField(fieldText As String)

        SearchCloseButton_Click()

        ' add the text to the filter text box
        AddFilterTextBox.Text = fieldText

        ' A trailing ": " marks a field prefix awaiting a value. The caret goes to the end so
        ' the user can type it.
        If fieldText.EndsWith(": ") Then
            ' leave popup open
            AddFilterTextBox.Focus()
            AddFilterTextBox.CaretIndex = fieldText.Length
        Else

            ' add text immediately
            AddFilterButton_Click()
            AddFilterTextBox.Focus()

        End If


    End Sub
    Private Sub MySearchFilterPopup_AddFilter(filter As RecipeFilter)
        SearchCloseButton_Click()
        AddSearchFilterAndRefilter(filter)
        AddFilterTextBox.Focus()
    End Sub

#End Region

#Region "event handlers relay"
    Private Sub AddFilterTextBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            AddFilterButton_Click()
        End If
    End Sub
    Private Sub AddFilterButton_Click()
        Dim filter = GetFilterFromString(AddFilterTextBox.Text)
        'clear the text
        AddFilterTextBox.Text = ""
        AddFilterTextBox.Focus()

        If filter IsNot Nothing Then
            AddSearchFilterAndRefilter(filter)
        End If

    End Sub
    Private Sub RemoveSearchFilterBreadcrumb(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The removal event originates on the breadcrumb itself.
        Dim sfb As SearchFilterBreadcrumb = CType(e.OriginalSource, SearchFilterBreadcrumb)
        RemoveSearchFilter(sfb)
        ResetAndRefilter()
        AddFilterTextBox.Focus()
    End Sub
    Private Sub ClearBreadcrumbs()
        BreadcrumbPanel.Children.Clear()
        BreadcrumbScrollViewer.Visibility = Windows.Visibility.Collapsed
        ' With no breadcrumbs, no filters apply, so the list shows every library recipe.
        _currentRecipeIDs = Library.Recipe.RecipeIDs
        RefreshListBox()
        AddFilterTextBox.Focus()
    End Sub
#End Region

#End Region

    Private Function GetFilterFromString(s As String) As RecipeFilter
        Dim t = s.Trim
        ' Blank input gives Nothing, and the caller adds no breadcrumb.
        If t = "" Then Return Nothing

        ' try to convert the string to a filter by:
        Dim filter As RecipeFilter = Nothing

        ' if the string contains a ":", separate it into a field:value pair
        If t.Contains(":") Then
            ' The text is split at the first colon only. Example: "cb: not Smith" gives field
            ' "cb" and value "not Smith".
            Dim field = t.Substring(0, t.IndexOf(":")).Trim
            Dim value = t.Substring(t.IndexOf(":") + 1).Trim
            ' An empty value, an unknown field or an unmatched category falls through to the
            ' keyword parse of the whole text. Example: "foo: bar" becomes a full-text filter
            ' on "foo: bar" unless a tag or category matches.
            If value.Length > 0 Then
                ' determine the type of filter based on the field
                Dim fieldLower = field.ToLower
                ' if the value is preceded by not, then treat it as a field:!value
                Dim excludeField = False
                ' The trailing space is required, so a value of just "not" is not an
                ' exclusion.
                If value.ToLower.StartsWith("not ") Then
                    excludeField = True
                    value = value.Substring(4).Trim
                End If
                Select Case fieldLower
                    Case "text"
                        filter = New FullTextFilter(value)
                    Case "name", "names", "title", "titles"  ' reads as name is ...
                        filter = New NameFilter(value)
                    Case "cookbook", "cookbooks", "cb"       ' reads as cookbook is
                        filter = New CookbookFilter(value)
                    Case "source", "sources"                    ' reads as source is
                        filter = New SourceFilter(value)
                    Case "author", "authors"                    ' reads as author is
                        filter = New AuthorFilter(value)
                    Case "website", "websites", "web site", "web sites"
                        filter = New WebsiteFilter(value)
                    Case "description", "descriptions", "desc"
                        filter = New DescriptionFilter(value)
                    Case "ingredients", "ingredient", "ings", "ing"
                        filter = New IngredientsFilter(value)
                    Case "directions", "direction", "procedures", "procedure"
                        filter = New DirectionsFilter(value)
                    Case "variations", "variation"              ' reads as variation includes
                        filter = New VariationsFilter(value)
                    Case "notes", "note"                        ' reads as note includes
                        filter = New NotesFilter(value)
                    Case "category", "categories"               ' reads as category is
                        ' will make an orfilter of tagfilter and categoryfilter
                        Dim filters As New List(Of RecipeFilter)
                        Dim c As Integer
                        ' Lookup keys are compared in lower case.
                        If Lexicon.Category.Lookup.TryGetValue(value.ToLower, c) Then
                            If Lexicon.Category.Categories(c).IsSelectable Then
                                filters.Add(New CategoryFilter(c))
                            End If
                        End If
                        Dim tagID As Integer
                        If Library.Tag.Lookup.TryGetValue(value.ToLower, tagID) Then
                            filters.Add(New TagFilter(tagID))
                        End If
                        If filters.Count = 1 Then
                            filter = filters(0)
                        ElseIf filters.Count > 1 Then
                            ' Both lookups succeeded, so c holds a valid category index for
                            ' the name.
                            filter = New OrFilter("category", Lexicon.Category.Categories(c).Name, filters)
                        End If
                End Select
                If filter IsNot Nothing Then
                    filter.IsExclude = excludeField
                    Return filter
                End If
            End If
        End If

        ' if still null
        ' check the string for not or no at the beginning and copy and parse the rest of the string
        Dim lowerText = t.ToLower
        Dim searchText = t
        Dim exclude = False
        If lowerText.StartsWith("not ") Then
            exclude = True
            lowerText = lowerText.Substring(4).Trim
            ' searchText keeps the original casing for the full-text search, while lowerText is
            ' lowercased for keyword matching. "not " removes 4 characters and "no " removes
            ' 3.
            searchText = t.Substring(4).Trim
        ElseIf lowerText.StartsWith("no ") Then
            exclude = True
            lowerText = lowerText.Substring(3).Trim
            searchText = t.Substring(3).Trim
        End If

        Select Case lowerText
            Case "trysoon", "try soon"
                filter = New TrySoonFilter
            Case "prepared", "checked", "checkmark"
                filter = New PreparedFilter
            Case "favorite", "favorites", "heart"
                filter = New FavoriteFilter
            Case "photo", "photograph", "photos", "photographs"
                filter = New HasPhotoFilter
            Case Else
                ' if the filter still hasn't been set, then check to see if the string contains a tag or category
                Dim filters As New List(Of RecipeFilter)
                Dim c As Integer
                If Lexicon.Category.Lookup.TryGetValue(lowerText, c) Then
                    If Lexicon.Category.Categories(c).IsSelectable Then
                        filters.Add(New CategoryFilter(c))
                    End If
                End If
                Dim tagID As Integer
                If Library.Tag.Lookup.TryGetValue(lowerText, tagID) Then
                    filters.Add(New TagFilter(tagID))
                End If
                If filters.Count = 0 Then
                    filter = New FullTextFilter(searchText)
                ElseIf filters.Count = 1 Then
                    filter = filters(0)
                ElseIf filters.Count > 1 Then
                    filter = New OrFilter("category", Lexicon.Category.Categories(c).Name, filters)
                End If

        End Select

        ' Every branch above sets filter, and Count 0 falls back to full text, so filter is
        ' not Nothing here.
        filter.IsExclude = exclude
        Return filter

    End Function
    ''' <summary>
    ''' A breadcrumb's Index must equal its position in BreadcrumbPanel. Later crumbs shift down
    ''' before the removal. Example: removing 1 of 0..3 renumbers 2 and 3 to 1 and 2.
    ''' </summary>
    Private Sub RemoveSearchFilter(sfb As SearchFilterBreadcrumb)

        ' remove breadcrumb and adjust index
        For index = sfb.Index + 1 To BreadcrumbPanel.Children.Count - 1
            Dim laterBreadcrumb = CType(BreadcrumbPanel.Children(index), SearchFilterBreadcrumb)
            laterBreadcrumb.Index -= 1
        Next
        BreadcrumbPanel.Children.RemoveAt(sfb.Index)

        ' hide when empty
        If BreadcrumbPanel.Children.Count = 0 Then BreadcrumbScrollViewer.Visibility = Windows.Visibility.Collapsed

    End Sub
    Private Sub AddSearchFilterAndRefilter(filter As RecipeFilter)

        ' if the filter is already on the breadcrumbs, do nothing
        For Each x As SearchFilterBreadcrumb In BreadcrumbPanel.Children
            ' Duplicates are detected with the filter's Equals, so an equal filter adds no
            ' second breadcrumb.
            If x.Filter.Equals(filter) Then
                Exit Sub
            End If
        Next

        ' add a breadcrumb
        BreadcrumbPanel.Children.Add(New SearchFilterBreadcrumb(BreadcrumbPanel.Children.Count, filter) With {.Margin = New Thickness(0, 0, 6, 6)})

        ' show ScrollViewer when shows breadcrumbs
        BreadcrumbScrollViewer.Visibility = Windows.Visibility.Visible

        ' reset current recipe ids
        ResetAndRefilter()

    End Sub

#End Region

End Class
