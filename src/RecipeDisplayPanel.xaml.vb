Imports System.Security.Permissions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports QuabeLix.Database.Library
Imports QuabeLix.Utilities
Imports QuabeLix.Database.Settings

Partial Public Class RecipeDisplayPanel

    ''' <summary>Event that gets raised when the recipe being displayed changes</summary>
    Public Event RecipeChanged(ByVal r As Recipe)

    ''' <summary>The recipe that this control is displaying</summary>
    Private _recipe As Recipe

    Dim _displayTicket As DisplayTicket

    ''' <summary>Set to true when the content of this control is changing</summary>
    Private _isLoading As Boolean = False

    ''' <summary>If true, the code in the event handlers will not run</summary>
    Private _ignore As Boolean = False

#Region " Properties "

    ''' <summary>True while the content of this control is changing</summary>
    Public ReadOnly Property IsLoading() As Boolean
        Get
            Return _isLoading
        End Get
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Called by the containing window so that key bindings work when the focus is on menu items
    ''' </summary>
    ''' <param name="target">The window that is hosting this control</param>
    Public Sub Initialize(ByVal target As Window)
        ' Both context menus need the target, because either viewer may be the one showing.
        PageMenu_New.CommandTarget = target
        PageMenu_Edit.CommandTarget = target
        PageMenu_Delete.CommandTarget = target
        PageMenu_Print.CommandTarget = target
        PageMenu_TrySoon.CommandTarget = target
        PageMenu_Prepared.CommandTarget = target
        PageMenu_Favorite.CommandTarget = target
        ScrollMenu_New.CommandTarget = target
        ScrollMenu_Edit.CommandTarget = target
        ScrollMenu_Delete.CommandTarget = target
        ScrollMenu_Print.CommandTarget = target
        ScrollMenu_TrySoon.CommandTarget = target
        ScrollMenu_Prepared.CommandTarget = target
        ScrollMenu_Favorite.CommandTarget = target
    End Sub

    ''' <summary>
    ''' Redraws the recipe already shown, using the new display ticket; if no recipe is held, both
    ''' viewers are cleared.
    ''' </summary>
    Public Sub Refresh(ByVal dt As DisplayTicket)
        ViewRecipe(_recipe, dt, True)
    End Sub

    ''' <summary>
    ''' This gets called when there is no recipe to display
    ''' </summary>
    Public Sub ViewNoRecipe()

        MyFlowDocumentPageViewer.Document = Nothing
        MyFlowDocumentScrollViewer.Document = Nothing


    End Sub

    ''' <summary>
    ''' Display the passed recipe
    ''' </summary>
    ''' <param name="r">The recipe to display</param>
    Public Sub ViewRecipe(ByVal r As Recipe, ByVal dt As DisplayTicket, Optional ByVal isRefresh As Boolean = False)

        ' _isLoading is used to prevent the CHECKED event handlers from firing while the recipe is loading
        _isLoading = True

        ' Save the recipe and display ticket as member variables
        _recipe = r
        _displayTicket = dt

        ' A Nothing recipe only clears both viewers and ends the load; the checked state of the
        ' try soon, prepared and favourite items is left as it was.
        If _recipe Is Nothing Then
            ' Do not process if the recipe passed is empty
            ViewNoRecipe()
            _isLoading = False
            Exit Sub
        End If

        ' dt is read here and must not be Nothing. The user's selected style and colour scheme are
        ' used only when the ticket leaves them empty.
        Dim displayStyle As QuabeLix.Database.Settings.Style = dt.Style
        Dim displayColorScheme As ColorScheme = dt.ColorScheme
        If displayStyle Is Nothing Then
            displayStyle = QuabeLix.Database.Settings.Style.Styles(UserSetting.UserSettings("SelectedStyleID").IntegerValue).Copy
        End If
        If displayColorScheme Is Nothing Then
            displayColorScheme = ColorScheme.ColorSchemes(UserSetting.UserSettings("SelectedColorSchemeID").IntegerValue)
        End If

        ' Create the Recipe Display
        Dim rd As New RecipeDisplay(dt)
        rd.Recipe = r

        ' These run while _isLoading is True, so the Checked handlers can tell a load from a user
        ' change.
        RefreshTrySoon(r.TrySoon)
        RefreshFavorite(r.Favorite)
        RefreshPrepared(r.Prepared)

        ' Get a flow document for the recipe display
        Dim fdRecipe As FlowDocument = rd.GetFlowDocument

        fdRecipe.Background = displayColorScheme.BackgroundColor.GetBrush
        fdRecipe.Cursor = Cursors.Arrow

        ' The new document goes to whichever viewer is visible, so the current view mode is kept
        ' when the recipe changes.
        If MyFlowDocumentScrollViewer.Visibility = Visibility.Visible Then
            MyFlowDocumentScrollViewer.Document = fdRecipe
        Else
            MyFlowDocumentPageViewer.Document = fdRecipe
        End If

        _isLoading = False
    End Sub

    ''' <summary>
    ''' Occurs when the mode is switched to scroll view
    ''' </summary>
    Private Sub ViewScrollButton_Checked()
        ScrollView_Click()
    End Sub

    ''' <summary>
    ''' Occurs when the mode is switched to page view
    ''' </summary>
    Private Sub ViewPageButton_Checked()
        PageView_Click()
    End Sub

    ''' <summary>
    ''' Toggles the view of the recipe book
    ''' </summary>
    Public Sub ToggleRecipeView()
        ' The scroll viewer starts collapsed, so page view is the mode until a switch is made.
        If MyFlowDocumentScrollViewer.Visibility = Visibility.Visible Then
            PageView_Click()
        Else
            ScrollView_Click()
        End If
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Switches the view of the recipe to scroll view
    ''' </summary>
    Public Sub ScrollView_Click()

        ' Setting IsChecked on the view menu items can lead back into this method or
        ' PageView_Click; the flag makes those nested calls return at once.
        If _ignore Then Exit Sub
        _ignore = True
        PageMenu_View_ScrollView.IsChecked = True
        ScrollMenu_View_ScrollView.IsChecked = True
        ' Assumes the application's main window is a MainWindow; the cast fails for any other
        ' window.
        CType(My.Application.MainWindow, MainWindow).Menu_View_ScrollView.IsChecked = True
        PageMenu_View_PageView.IsChecked = False
        ScrollMenu_View_PageView.IsChecked = False
        CType(My.Application.MainWindow, MainWindow).Menu_View_PageView.IsChecked = False

        Dim doc As FlowDocument = CType(MyFlowDocumentPageViewer.Document, FlowDocument)
        If doc IsNot Nothing Then
            ' A FlowDocument can belong to only one viewer at a time, so it is detached from the
            ' page viewer before the scroll viewer is given it; reversing these two lines makes
            ' WPF reject the assignment.
            MyFlowDocumentPageViewer.Document = Nothing
            MyFlowDocumentScrollViewer.Document = doc
        End If

        MyFlowDocumentScrollViewer.Visibility = Visibility.Visible
        MyFlowDocumentPageViewer.Visibility = Visibility.Collapsed

        ' Stored as "scroll" or "page" so the chosen view is remembered between sessions.
        UserSetting.UserSettings("RecipeView").TextValue = "scroll"
        UserSetting.UserSettings("RecipeView").Update()
        _ignore = False
    End Sub

    ''' <summary>
    ''' Switches the view of the recipe to page view
    ''' </summary>
    Public Sub PageView_Click()

        If _ignore Then Exit Sub
        _ignore = True
        PageMenu_View_PageView.IsChecked = True
        ScrollMenu_View_PageView.IsChecked = True
        CType(My.Application.MainWindow, MainWindow).Menu_View_PageView.IsChecked = True
        PageMenu_View_ScrollView.IsChecked = False
        ScrollMenu_View_ScrollView.IsChecked = False
        CType(My.Application.MainWindow, MainWindow).Menu_View_ScrollView.IsChecked = False

        Dim doc As FlowDocument = MyFlowDocumentScrollViewer.Document
        If doc IsNot Nothing Then
            ' Detach from the scroll viewer first, for the same reason as in ScrollView_Click.
            MyFlowDocumentScrollViewer.Document = Nothing
            MyFlowDocumentPageViewer.Document = doc
        End If

        MyFlowDocumentScrollViewer.Visibility = Visibility.Collapsed
        MyFlowDocumentPageViewer.Visibility = Visibility.Visible

        UserSetting.UserSettings("RecipeView").TextValue = "page"
        UserSetting.UserSettings("RecipeView").Update()
        _ignore = False
    End Sub

    ''' <summary>
    ''' Send the current viewer document to the printer
    ''' </summary>
    Private Sub PrintRecipe()

        ' I hate about this is that if there are more commands associated with the print button, they don't work if executed this way
        ApplicationCommands.Print.Execute(Nothing, Me)
    End Sub

    ''' <summary>
    ''' The toolbar button, both context menus and the main window menu are all set, so the flag
    ''' matches whichever viewer is showing.
    ''' </summary>
    Public Sub RefreshTrySoon(ByVal v As Boolean)
        TrySoonButton.IsChecked = v
        PageMenu_TrySoon.IsChecked = v
        ScrollMenu_TrySoon.IsChecked = v
        CType(My.Application.MainWindow, MainWindow).Menu_Recipe_TrySoon.IsChecked = v
    End Sub
    Public Sub RefreshPrepared(ByVal v As Boolean)
        PreparedButton.IsChecked = v
        PageMenu_Prepared.IsChecked = v
        ScrollMenu_Prepared.IsChecked = v
        CType(My.Application.MainWindow, MainWindow).Menu_Recipe_Prepared.IsChecked = v
    End Sub
    Public Sub RefreshFavorite(ByVal v As Boolean)
        FavoriteButton.IsChecked = v
        PageMenu_Favorite.IsChecked = v
        ScrollMenu_Favorite.IsChecked = v
        CType(My.Application.MainWindow, MainWindow).Menu_Recipe_Favorite.IsChecked = v
    End Sub

#End Region

End Class
