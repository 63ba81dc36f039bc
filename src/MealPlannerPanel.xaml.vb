' Shows a seven-day meal calendar that starts at a chosen date, loads the calendar entries for
' that week, and lets the user add or remove the displayed recipe on each day. SetReferenceDate is
' the central path: the calendar selection, Initialize and Refresh all lead into it, and it
' rebuilds the day headings, the highlighted days, the cached entries and the seven item lists.
' Additions and removals change the database, the _calendarRecipes cache and the on-screen panels
' together, then push an undo command. The Revert functions replay these changes when the user
' undoes or redoes. Each on-screen item is a Border built by CreateItem, and later code depends on
' that layout.
Imports System.Windows
Imports System.Windows.Controls

Imports QuabeLix.Database.Library

Partial Public Class MealPlannerPanel
	Inherits System.Windows.Controls.UserControl

#Region " Private Fields "

	''' <summary>
	''' First of the seven shown days; the later days are reached with AddDays(1) to AddDays(6).
	''' </summary>
	Private _referenceDate As Date

	''' <summary>
	''' Entries for the shown week, keyed by date text in the same yyyy/MM/dd form stored in
	''' CalendarRecipe.CalendarDate. After SetReferenceDate, every one of the seven days has a key,
	''' even if its list is empty.
	''' </summary>
	Private _calendarRecipes As IDictionary(Of String, IList(Of CalendarRecipe))

	''' <summary>
	''' Recipe that the per-day add and remove buttons act on and that their tooltips name.
	''' </summary>
	Private _displayedRecipeID As Integer

	''' <summary>
	''' Set while SetReferenceDate runs, so calls that reach it again during a rebuild return at
	''' once.
	''' </summary>
	Private _busy As Boolean = False

#End Region

#Region " Constructor "

	Public Sub New()
		InitializeComponent()
	End Sub

#End Region

#Region " Public Events "

	Public Event SelectedRecipeIDChanged(recipeID As Integer)

#End Region

#Region " Public Interface "

	Public Property DisplayedRecipeID As Integer
		Get
			Return _displayedRecipeID
		End Get
		Set(value As Integer)
			' Tooltips are refreshed right away so the add buttons name the new recipe without
			' waiting for a week change.
			_displayedRecipeID = value
			RefreshToolTips()
		End Set
	End Property

	Public Sub Initialize()
		' Setting SelectedDate lets the calendar's selection handler build the first week.
		MyCalendar.SelectedDate = Today
	End Sub

	Private Sub MyCalendar_SelectedDatesChanged()
		' A cleared selection has no value; in that case the shown week stays as it is.
		If MyCalendar.SelectedDate.HasValue Then SetReferenceDate(MyCalendar.SelectedDate.Value)
	End Sub

	Public Sub Refresh()
		' Reloads the current week from the database and rebuilds every panel.
		Call SetReferenceDate(_referenceDate)
	End Sub

	Private Sub SetReferenceDate(d As Date)
		' Guards against re-entry, for example from calendar events raised by the DisplayDate
		' changes below.
		If _busy Then Return
		_busy = True

		_referenceDate = d
		DayOneTextBlock.Text = _referenceDate.ToString("ddd, MMM d")
		DayTwoTextBlock.Text = _referenceDate.AddDays(1).ToString("ddd, MMM d")
		DayThreeTextBlock.Text = _referenceDate.AddDays(2).ToString("ddd, MMM d")
		DayFourTextBlock.Text = _referenceDate.AddDays(3).ToString("ddd, MMM d")
		DayFiveTextBlock.Text = _referenceDate.AddDays(4).ToString("ddd, MMM d")
		DaySixTextBlock.Text = _referenceDate.AddDays(5).ToString("ddd, MMM d")
		DaySevenTextBlock.Text = _referenceDate.AddDays(6).ToString("ddd, MMM d")

		' Replaces the highlight set with exactly the seven shown days.
		HighlightDaysConverter.Days.Clear()
		HighlightDaysConverter.Days.Add(_referenceDate)
		HighlightDaysConverter.Days.Add(_referenceDate.AddDays(1))
		HighlightDaysConverter.Days.Add(_referenceDate.AddDays(2))
		HighlightDaysConverter.Days.Add(_referenceDate.AddDays(3))
		HighlightDaysConverter.Days.Add(_referenceDate.AddDays(4))
		HighlightDaysConverter.Days.Add(_referenceDate.AddDays(5))
		HighlightDaysConverter.Days.Add(_referenceDate.AddDays(6))

		' Moving DisplayDate away first and then back to d makes the property really change even
		' when d is already displayed, so the calendar redraws with the new highlights.
		MyCalendar.DisplayDate = New Date
		MyCalendar.DisplayDate = d

		_calendarRecipes = CalendarRecipe.FindByDateRange(_referenceDate.ToString("yyyy/MM/dd"), _referenceDate.AddDays(6).ToString("yyyy/MM/dd"))
		Dim day As Date = _referenceDate
		' Adds an empty list for each day that has no stored entries, so the seven lookups below
		' never miss a key. For example, if only two days have entries, five empty lists are
		' added.
		While day <= _referenceDate.AddDays(6)
			If Not _calendarRecipes.ContainsKey(day.ToString("yyyy/MM/dd")) _
				Then _calendarRecipes.Add(day.ToString("yyyy/MM/dd"), New List(Of CalendarRecipe))
			day = day.AddDays(1)
		End While

		' Each panel is cleared and refilled from the cache in stored order, so panel children and
		' cache lists start out matching.
		DayOneStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.ToString("yyyy/MM/dd"))
			DayOneStackPanel.Children.Add(CreateItem(cr))
		Next cr

		DayTwoStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.AddDays(1).ToString("yyyy/MM/dd"))
			DayTwoStackPanel.Children.Add(CreateItem(cr))
		Next cr

		DayThreeStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.AddDays(2).ToString("yyyy/MM/dd"))
			DayThreeStackPanel.Children.Add(CreateItem(cr))
		Next cr

		DayFourStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.AddDays(3).ToString("yyyy/MM/dd"))
			DayFourStackPanel.Children.Add(CreateItem(cr))
		Next cr

		DayFiveStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.AddDays(4).ToString("yyyy/MM/dd"))
			DayFiveStackPanel.Children.Add(CreateItem(cr))
		Next cr

		DaySixStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.AddDays(5).ToString("yyyy/MM/dd"))
			DaySixStackPanel.Children.Add(CreateItem(cr))
		Next cr

		DaySevenStackPanel.Children.Clear()
		For Each cr As CalendarRecipe In _calendarRecipes(_referenceDate.AddDays(6).ToString("yyyy/MM/dd"))
			DaySevenStackPanel.Children.Add(CreateItem(cr))
		Next cr

		RefreshScrollBarVisibility()
		RefreshToolTips()

		_busy = False
	End Sub

	Private Sub RefreshScrollBarVisibility()
		' A scroll bar is shown only past five items: 6 items gives Visible, 5 gives Hidden.
		DayOneScrollViewer.VerticalScrollBarVisibility = If(DayOneStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
		DayTwoScrollViewer.VerticalScrollBarVisibility = If(DayTwoStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
		DayThreeScrollViewer.VerticalScrollBarVisibility = If(DayThreeStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
		DayFourScrollViewer.VerticalScrollBarVisibility = If(DayFourStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
		DayFiveScrollViewer.VerticalScrollBarVisibility = If(DayFiveStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
		DaySixScrollViewer.VerticalScrollBarVisibility = If(DaySixStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
		DaySevenScrollViewer.VerticalScrollBarVisibility = If(DaySevenStackPanel.Children.Count > 5, ScrollBarVisibility.Visible, ScrollBarVisibility.Hidden)
	End Sub

	Private Sub RefreshToolTips()
		' An unknown recipe ID leaves the earlier tooltips unchanged, because RecipeNames is only
		' read for known IDs.
		If Not Recipe.RecipeIDs.Contains(_displayedRecipeID) Then Return

		DayOneAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.ToString("ddd, MMM d") & "."
		DayTwoAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.AddDays(1).ToString("ddd, MMM d") & "."
		DayThreeAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.AddDays(2).ToString("ddd, MMM d") & "."
		DayFourAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.AddDays(3).ToString("ddd, MMM d") & "."
		DayFiveAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.AddDays(4).ToString("ddd, MMM d") & "."
		DaySixAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.AddDays(5).ToString("ddd, MMM d") & "."
		DaySevenAddButton.ToolTip = "Add """ & Recipe.RecipeNames(_displayedRecipeID) & """ to the calendar for " & _referenceDate.AddDays(6).ToString("ddd, MMM d") & "."
	End Sub

	Public Sub UpdateRecipeID(recipeID As Integer)
		' Updates the name shown on every item for a recipe, for example after it is renamed. This
		' depends on CreateItem's layout: Border, then Grid, with the view button at child 0 and
		' the remove button at child 1.
		For Each sp In {DayOneStackPanel, DayTwoStackPanel, DayThreeStackPanel, DayFourStackPanel, DayFiveStackPanel, DaySixStackPanel, DaySevenStackPanel}
			For Each b As Border In sp.Children
				If DirectCast(b.Tag, CalendarRecipe).RecipeID = recipeID Then
					Dim g = DirectCast(b.Child, Grid)
					Dim viewButton = DirectCast(g.Children(0), Button)
					Dim removeButton = DirectCast(g.Children(1), Button)
					viewButton.Content = Recipe.RecipeNames(recipeID)
					viewButton.ToolTip = "View """ & Recipe.RecipeNames(recipeID) & """."
					removeButton.ToolTip = "Remove """ & Recipe.RecipeNames(recipeID) & """ from the calendar."
				End If
			Next b
		Next sp
	End Sub

	''' <summary>
	''' Used by undo to restore an entry. The entry gets its own row back, but it is shown only
	''' when its date falls in the displayed week.
	''' </summary>
	Private Sub AddCalendarRecipe(cr As CalendarRecipe)
		' The entry is cached and shown only if its date is a key of the loaded week. Otherwise
		' only the database row and the undo command are created.
		If _calendarRecipes.ContainsKey(cr.CalendarDate) Then
			_calendarRecipes(cr.CalendarDate).Add(cr)
			Dim d As Date = _referenceDate
			For Each sp In {DayOneStackPanel, DayTwoStackPanel, DayThreeStackPanel, DayFourStackPanel, DayFiveStackPanel, DaySixStackPanel, DaySevenStackPanel}
				' Walks the seven panels with a parallel date, starting at _referenceDate, to find
				' the panel for the entry's date.
				If d.ToString("yyyy/MM/dd") = cr.CalendarDate Then
					sp.Children.Add(CreateItem(cr))
					If sp.Children.Count > 5 Then
						' UpdateLayout is run before scrolling so the new item is measured, and
						' scrolling to Double.MaxValue then shows it at the bottom.
						DirectCast(sp.Parent, ScrollViewer).UpdateLayout()
						DirectCast(sp.Parent, ScrollViewer).ScrollToVerticalOffset(Double.MaxValue)
					End If
					Exit For
				End If
				d = d.AddDays(1)
			Next sp
		End If
		' Inserting again is what gives the undone entry its row back. A new undo command is also
		' pushed for this addition.
		cr.Insert()
		Dim ec As New Utilities.EditCommand(cr, "Add Recipe to Calendar", AddressOf RevertRemoveCalendarRecipe, AddressOf RevertAddCalendarRecipe)
		My.Application.GlobalUndoProvider.AddEditCommand(ec)
		RefreshScrollBarVisibility()
	End Sub

	Private Sub AddCalendarRecipe(d As Date, sp As StackPanel)
		' Does nothing until a known recipe is displayed.
		If Not Recipe.RecipeIDs.Contains(_displayedRecipeID) Then Return
		Dim cr As New CalendarRecipe
		cr.CalendarDate = d.ToString("yyyy/MM/dd")
		cr.RecipeID = DisplayedRecipeID
		If _calendarRecipes.ContainsKey(cr.CalendarDate) AndAlso _calendarRecipes(cr.CalendarDate).Count > 0 Then
			' The new entry goes after the last one in the day's list: if the last SortOrder is 3,
			' the new one is 4. An empty or missing day starts at 1.
			cr.SortOrder = _calendarRecipes(cr.CalendarDate)(_calendarRecipes(cr.CalendarDate).Count - 1).SortOrder + 1
			For Each r In _calendarRecipes(cr.CalendarDate)
				' The same recipe is never added twice to one day; the method returns before
				' anything is written.
				If cr.RecipeID = r.RecipeID Then Return
			Next r
		Else
			cr.SortOrder = 1
		End If

		' The row is inserted before the item is created, so the entry's stored values are already
		' set when CreateItem and later removal read it.
		cr.Insert()

		sp.Children.Add(CreateItem(cr))
		If sp.Children.Count > 5 Then
			DirectCast(sp.Parent, ScrollViewer).UpdateLayout()
			DirectCast(sp.Parent, ScrollViewer).ScrollToVerticalOffset(Double.MaxValue)
		End If

		' The cache is updated after the panel. The key exists because d is one of the seven days
		' loaded by SetReferenceDate.
		_calendarRecipes(cr.CalendarDate).Add(cr)

		' The Revert delegates are given in the reverse order from the remove case: RevertRemove
		' re-adds the entry and RevertAdd removes it.
		Dim ec As New Utilities.EditCommand(cr, "Add Recipe to Calendar", AddressOf RevertRemoveCalendarRecipe, AddressOf RevertAddCalendarRecipe)
		My.Application.GlobalUndoProvider.AddEditCommand(ec)
		RefreshScrollBarVisibility()

	End Sub

	''' <summary>
	''' Removes one specific entry, matched by CalendarRecipeID. It is called from an item's own
	''' remove button and when an addition is undone.
	''' </summary>
	Private Sub RemoveCalendarRecipe(cr As CalendarRecipe)
		If _calendarRecipes.ContainsKey(cr.CalendarDate) Then
			_calendarRecipes(cr.CalendarDate).Remove(cr)
		End If

		For Each sp In {DayOneStackPanel, DayTwoStackPanel, DayThreeStackPanel, DayFourStackPanel, DayFiveStackPanel, DaySixStackPanel, DaySevenStackPanel}
			For Each b As Border In sp.Children
				If DirectCast(b.Tag, CalendarRecipe).CalendarRecipeID = cr.CalendarRecipeID Then
					sp.Children.Remove(b)
					' If more than five items are left, the scroll position is kept. Otherwise the
					' viewer is scrolled back to the top, now that no scroll bar is shown.
					If sp.Children.Count > 5 Then Exit For
					DirectCast(sp.Parent, ScrollViewer).UpdateLayout()
					DirectCast(sp.Parent, ScrollViewer).ScrollToVerticalOffset(0)
					Exit For
				End If
			Next b
		Next sp

		' The row is deleted even when the entry is not shown in the current week.
		CalendarRecipe.Delete(cr.CalendarRecipeID)
		Dim ec As New Utilities.EditCommand(cr, "Remove Recipe from Calendar", AddressOf RevertAddCalendarRecipe, AddressOf RevertRemoveCalendarRecipe)
		My.Application.GlobalUndoProvider.AddEditCommand(ec)
		RefreshScrollBarVisibility()
	End Sub

	''' <summary>
	''' Removes the first entry in this panel whose RecipeID matches. It is used by the per-day
	''' remove buttons, which act on the displayed recipe.
	''' </summary>
	Private Sub RemoveCalendarRecipe(sp As StackPanel, recipeID As Integer)
		For Each b As Border In sp.Children
			If DirectCast(b.Tag, CalendarRecipe).RecipeID = recipeID Then
				Dim cr As CalendarRecipe = DirectCast(b.Tag, CalendarRecipe)
				sp.Children.Remove(b)
				If _calendarRecipes.ContainsKey(cr.CalendarDate) Then
					_calendarRecipes(cr.CalendarDate).Remove(cr)
				End If
				CalendarRecipe.Delete(cr.CalendarRecipeID)
				Dim ec As New Utilities.EditCommand(cr, "Remove Recipe from Calendar", AddressOf RevertAddCalendarRecipe, AddressOf RevertRemoveCalendarRecipe)
				My.Application.GlobalUndoProvider.AddEditCommand(ec)
				RefreshScrollBarVisibility()
				' Once five or fewer items remain the scroll bar is hidden, so the view is reset
				' to the top.
				If sp.Children.Count <= 5 Then
					DirectCast(sp.Parent, ScrollViewer).UpdateLayout()
					DirectCast(sp.Parent, ScrollViewer).ScrollToVerticalOffset(0)
				End If
				' Returns at once after changing the collection, so the loop never continues over
				' the modified children.
				Return
			End If
		Next b
	End Sub

#End Region

#Region " UI Event Handlers "

	''' <summary>
	''' Undo or redo step that removes an addition. It returns the same entry for the undo system to
	''' keep.
	''' </summary>
	Private Function RevertAddCalendarRecipe(o As Object) As Object
		Dim cr As CalendarRecipe = DirectCast(o, CalendarRecipe)
		RemoveCalendarRecipe(cr)
		Return cr
	End Function

	''' <summary>
	''' Undo or redo step that re-adds a removed entry by calling the overload that also inserts it
	''' into the database.
	''' </summary>
	Private Function RevertRemoveCalendarRecipe(o As Object) As Object
		Dim cr As CalendarRecipe = DirectCast(o, CalendarRecipe)
		AddCalendarRecipe(cr)
		Return cr
	End Function

	''' <summary>
	''' The Border's Tag holds the entry, and each button's Tag holds a Pair with an action word
	''' that LinkButton_Click reads. UpdateRecipeID and both remove methods depend on this
	''' structure.
	''' </summary>
	Private Function CreateItem(cr As CalendarRecipe) As UIElement
		Dim b As New Border
		Dim g As New Grid
		g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
		' The star column lets the name take up the free width, and the auto column sizes to the
		' remove button.
		g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
		g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Auto)})

		Dim viewButton As New Button
		viewButton.Content = Recipe.RecipeNames(cr.RecipeID)
		viewButton.ToolTip = "View """ & Recipe.RecipeNames(cr.RecipeID) & """."
		viewButton.Margin = New Windows.Thickness(4, 0, 2, 0)
		viewButton.VerticalAlignment = Windows.VerticalAlignment.Center
		viewButton.Tag = New Utilities.Pair(Of CalendarRecipe, String)(cr, "display")
		viewButton.HorizontalAlignment = Windows.HorizontalAlignment.Left
		viewButton.Style = DirectCast(FindResource("LinkButtonStyle"), System.Windows.Style)
		Grid.SetColumn(viewButton, 0)
		g.Children.Add(viewButton)

		Dim removeButton As New Button
		removeButton.ToolTip = "Remove """ & Recipe.RecipeNames(cr.RecipeID) & """ from the calendar."
		removeButton.Template = DirectCast(FindResource("RemoveButtonTemplate"), System.Windows.Controls.ControlTemplate)
		removeButton.Margin = New Windows.Thickness(2)
		removeButton.VerticalAlignment = Windows.VerticalAlignment.Center
		removeButton.Tag = New Utilities.Pair(Of CalendarRecipe, String)(cr, "remove")
		Grid.SetColumn(removeButton, 1)
		g.Children.Add(removeButton)

		With b
			' A fixed height of 29 per item is what makes the five-item scroll threshold match the
			' visible space.
			.Height = 29
			.BorderThickness = New Windows.Thickness(0, 0, 0, 1)
			.BorderBrush = Windows.Media.Brushes.Silver
			.Background = Windows.Media.Brushes.White
			.Tag = cr
			.Child = g
		End With

		Return b
	End Function

	''' <summary>
	''' AddDay1 to AddDay7 map day offsets 0 to 6 onto their panels.
	''' </summary>
	Public Sub AddDay1()
		Call AddCalendarRecipe(_referenceDate, DayOneStackPanel)
	End Sub

	Public Sub AddDay2()
		Call AddCalendarRecipe(_referenceDate.AddDays(1), DayTwoStackPanel)
	End Sub

	Public Sub AddDay3()
		Call AddCalendarRecipe(_referenceDate.AddDays(2), DayThreeStackPanel)
	End Sub

	Public Sub AddDay4()
		Call AddCalendarRecipe(_referenceDate.AddDays(3), DayFourStackPanel)
	End Sub

	Public Sub AddDay5()
		Call AddCalendarRecipe(_referenceDate.AddDays(4), DayFiveStackPanel)
	End Sub

	Public Sub AddDay6()
		Call AddCalendarRecipe(_referenceDate.AddDays(5), DaySixStackPanel)
	End Sub

	Public Sub AddDay7()
		Call AddCalendarRecipe(_referenceDate.AddDays(6), DaySevenStackPanel)
	End Sub

	''' <summary>
	''' RemoveDay1 to RemoveDay7 remove the displayed recipe from the matching day, if it is there.
	''' </summary>
	Public Sub RemoveDay1()
		Call RemoveCalendarRecipe(DayOneStackPanel, _displayedRecipeID)
	End Sub

	Public Sub RemoveDay2()
		Call RemoveCalendarRecipe(DayTwoStackPanel, _displayedRecipeID)
	End Sub

	Public Sub RemoveDay3()
		Call RemoveCalendarRecipe(DayThreeStackPanel, _displayedRecipeID)
	End Sub

	Public Sub RemoveDay4()
		Call RemoveCalendarRecipe(DayFourStackPanel, _displayedRecipeID)
	End Sub

	Public Sub RemoveDay5()
		Call RemoveCalendarRecipe(DayFiveStackPanel, _displayedRecipeID)
	End Sub

	Public Sub RemoveDay6()
		Call RemoveCalendarRecipe(DaySixStackPanel, _displayedRecipeID)
	End Sub

	Public Sub RemoveDay7()
		Call RemoveCalendarRecipe(DaySevenStackPanel, _displayedRecipeID)
	End Sub

	Private Sub LinkButton_Click(sender As Object, e As RoutedEventArgs)
		' Uses e.OriginalSource so one handler serves the view and remove buttons of every item.
		' The Pair tag carries the entry and an action word, either "display" or "remove".
		Dim p As Utilities.Pair(Of CalendarRecipe, String) = DirectCast(DirectCast(e.OriginalSource, Button).Tag, Utilities.Pair(Of CalendarRecipe, String))
		Select Case p.Second
			Case "display"
				RaiseEvent SelectedRecipeIDChanged(p.First.RecipeID)
			Case "remove"
				RemoveCalendarRecipe(p.First)
		End Select
	End Sub

#End Region

End Class
