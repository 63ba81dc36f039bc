' A display-options window for a recipe view. Most handlers write the user's choice to the shared
' DisplayTicket and to a stored UserSetting (set the value, then Update), then redraw the recipe
' panel through RefreshRecipeDisplay. The constructor copies the current ticket and settings into
' the controls and calls the matching handlers directly. A stack of Boolean flags holds back
' redraws while that happens. Custom unit names come from per-unit settings and are edited through
' a dialog, and the style and color-scheme panels save when the window closes.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports QuabeLix.Database.Settings
Imports QuabeLix.Utilities

Public Class DisplayOptionsWindow
    Private _currentStyle As Database.Settings.Style
    Private _recipeDisplayPanel As RecipeDisplayPanel
    Private _displayTicket As DisplayTicket
    ''' <summary>
    ''' The top of this stack decides whether RefreshRecipeDisplay redraws: True holds redraws back,
    ''' False allows them. Push True to hold back and Pop to return to the previous state. The False
    ''' at the bottom must stay there, because Peek on an empty Stack throws
    ''' InvalidOperationException.
    ''' </summary>
    Private _delayRefresh As New Stack(Of Boolean)
    Private Sub ShowHelp()
    End Sub

    Public Sub New(ByVal rdp As RecipeDisplayPanel, ByVal dt As DisplayTicket)
        InitializeComponent()

        _delayRefresh.Push(False) 'Ready to update the screen now.
        _delayRefresh.Push(True) 'ignore the changes that happen during window initialization but haven't been made yet.

        _recipeDisplayPanel = rdp

        _displayTicket = dt

        ' Both sub-panels get the same recipe panel and ticket that this window edits, plus this
        ' window itself. Their changed state is saved later from DisplayOptionsWindow_Closing.
        MyStylePanel.Initialize(rdp, dt, Me)
        MyColorSchemePanel.Initialize(rdp, dt, Me)

        ' Each branch checks the radio button and also calls its handler directly. That sets the
        ' ticket and the setting and enables or disables the custom grid, while the True pushed
        ' above stops the redraw. If the ticket holds any other value, no unit radio button is
        ' checked.
        Select Case _displayTicket.UnitDisplay
            Case UnitDisplay.AsIs
                UnitDisplayAsIs.IsChecked = True
                UnitDisplayAsIs_Checked()
            Case UnitDisplay.Full
                UnitDisplayFull.IsChecked = True
                UnitDisplayFull_Checked()
            Case UnitDisplay.Custom
                UnitDisplayCustom.IsChecked = True
                UnitDisplayCustom_Checked()
        End Select

        PopulateUnitDisplayCustomListBox()

        ' Only the three listed strings check a button. Any other stored value leaves every
        ' display-time radio button unchecked. The same is true for the edit-time block below.
        Select Case UserSetting.UserSettings("DisplayTimeFormat").TextValue
            Case "DaysHoursMinutes"
                DisplayTimeDaysHoursMinutes.IsChecked = True
                DisplayTimeDaysHoursMinutes_Checked()
            Case "DHrMin"
                DisplayTimeDhrMin.IsChecked = True
                DisplayTimeDHrMin_Checked()
            Case "Colon"
                DisplayTimeColon.IsChecked = True
                DisplayTimeColon_Checked()
        End Select

        Select Case UserSetting.UserSettings("EditTimeFormat").TextValue
            Case "DaysHoursMinutes"
                EditTimeDaysHoursMinutes.IsChecked = True
                EditTimeDaysHoursMinutes_Checked()
            Case "DHrMin"
                EditTimeDhrMin.IsChecked = True
                EditTimeDHrMin_Checked()
            Case "Colon"
                EditTimeColon.IsChecked = True
                EditTimeColon_Checked()
        End Select

        ' Here only the radio button is set. The template handler is not called directly, so the
        ' selector's item template is not applied from this constructor.
        Select Case UserSetting.UserSettings("RecipeListItemTemplate").TextValue
            Case "SimpleListTemplate"
                RecipeListItemTemplate_SimpleListTemplate.IsChecked = True
            Case "ThumbnailCategoriesTemplate"
                RecipeListItemTemplate_ThumbnailCategoriesTemplate.IsChecked = True
        End Select

        ' This one checkbox mirrors only ShowIngredientsHeading. Its handlers, however, switch all
        ' four section headings together.
        ShowSectionHeadings.IsChecked = dt.ShowIngredientsHeading
        DescriptionItalic.IsChecked = dt.DescriptionItalic
        HighlightIngredients.IsChecked = dt.HighlightIngredients
        IngredientsBold.IsChecked = dt.IngredientsBold

        ' Popping the True leaves the bottom False on top, so from now on every handler that calls
        ' RefreshRecipeDisplay redraws the recipe panel.
        _delayRefresh.Pop() 'Now start listening for changes.
    End Sub

    ''' <summary>
    ''' Lists unit numbers 1 to 56 that have both a "UnitDisplay &lt;singular&gt;" and a
    ''' "UnitDisplayPlural &lt;singular&gt;" setting. Units missing either key are left out. Each
    ''' item's Tag keeps its unit number so the edit button can find the settings again. For
    ''' example, a unit "cup" stored as "cup"/"cups" shows "Cup: cup, cups", and one stored as
    ''' "oz"/"oz" shows only "Oz: oz".
    ''' </summary>
    Private Sub PopulateUnitDisplayCustomListBox()
        Dim UnitNumber As Integer
        Dim UnitSingular, CustomPlural, ItemText As String
        Dim lbi As ListBoxItem

        For UnitNumber = 1 To 56
            UnitSingular = Quantity.UnitStringSingular(UnitNumber)
            Dim UnitSingularSetting As String = "UnitDisplay " & UnitSingular
            Dim UnitPluralSetting As String = "UnitDisplayPlural " & UnitSingular
            If UserSetting.UserSettings.ContainsKey(UnitSingularSetting) _
            AndAlso UserSetting.UserSettings.ContainsKey(UnitPluralSetting) Then

                Dim CustomSingular As String = UserSetting.UserSettings(UnitSingularSetting).TextValue
                CustomPlural = UserSetting.UserSettings(UnitPluralSetting).TextValue

                ItemText = StrConv(UnitSingular, VbStrConv.ProperCase) & ": " & CustomSingular
                If CustomSingular <> CustomPlural Then ItemText &= ", " & CustomPlural

                lbi = New ListBoxItem()
                lbi.Content = ItemText
                lbi.Tag = UnitNumber

                UnitDisplayCustomListBox.Items.Add(lbi)
            End If
        Next

        ' Sorting on Content orders the list by the text shown, not by unit number.
        UnitDisplayCustomListBox.Items.SortDescriptions _
            .Add(New SortDescription("Content", ListSortDirection.Ascending))

    End Sub

    Private Sub OKButton_Click()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on every close, whether from the OK button or the window frame, so both sub-panels
    ''' always get the chance to save.
    ''' </summary>
    Private Sub DisplayOptionsWindow_Closing(sender As Object, e As CancelEventArgs)
        MyStylePanel.SaveBeforeClosing()
        MyColorSchemePanel.SaveBeforeClosing()
    End Sub


    ''' <summary>
    ''' Every redraw goes through this method, so the flag on top of _delayRefresh can hold back all
    ''' handlers at once. The whole ticket is passed each time, and the panel redraws from its
    ''' current state.
    ''' </summary>
    Private Sub RefreshRecipeDisplay()
        If Not _delayRefresh.Peek() Then
            _recipeDisplayPanel.Refresh(_displayTicket)
        End If
    End Sub

    ''' <summary>
    ''' Display-time handlers redraw the recipe because the shown times depend on this format. The
    ''' edit-time handlers below only store the setting and do not redraw.
    ''' </summary>
    Private Sub DisplayTimeDaysHoursMinutes_Checked()
        UserSetting.UserSettings("DisplayTimeFormat").TextValue = "DaysHoursMinutes"
        UserSetting.UserSettings("DisplayTimeFormat").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub DisplayTimeDHrMin_Checked()
        UserSetting.UserSettings("DisplayTimeFormat").TextValue = "DHrMin"
        UserSetting.UserSettings("DisplayTimeFormat").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub DisplayTimeColon_Checked()
        UserSetting.UserSettings("DisplayTimeFormat").TextValue = "Colon"
        UserSetting.UserSettings("DisplayTimeFormat").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub EditTimeDaysHoursMinutes_Checked()
        UserSetting.UserSettings("EditTimeFormat").TextValue = "DaysHoursMinutes"
        UserSetting.UserSettings("EditTimeFormat").Update()
    End Sub

    Private Sub EditTimeDHrMin_Checked()
        UserSetting.UserSettings("EditTimeFormat").TextValue = "DHrMin"
        UserSetting.UserSettings("EditTimeFormat").Update()
    End Sub

    Private Sub EditTimeColon_Checked()
        UserSetting.UserSettings("EditTimeFormat").TextValue = "Colon"
        UserSetting.UserSettings("EditTimeFormat").Update()
    End Sub

    Private Sub RecipeListItemTemplate_SimpleListTemplate_Checked()
        UserSetting.UserSettings("RecipeListItemTemplate").TextValue = "SimpleListTemplate"
        UserSetting.UserSettings("RecipeListItemTemplate").Update()
        ' DirectCast throws InvalidCastException if the application's main window is not a
        ' MainWindow. The chosen template is applied to the recipe selector at once, as well as
        ' being stored.
        DirectCast(My.Application.MainWindow, MainWindow).MyRecipeSelector.SetItemTemplate("SimpleListTemplate")
    End Sub

    Private Sub RecipeListItemTemplate_ThumbnailCategoriesTemplate_Checked()
        UserSetting.UserSettings("RecipeListItemTemplate").TextValue = "ThumbnailCategoriesTemplate"
        UserSetting.UserSettings("RecipeListItemTemplate").Update()
        DirectCast(My.Application.MainWindow, MainWindow).MyRecipeSelector.SetItemTemplate("ThumbnailCategoriesTemplate")
    End Sub

    ''' <summary>
    ''' The three unit-display handlers differ only in the enum value. The custom-names grid is
    ''' enabled only for Custom. The enum is stored as the integer SelectedUnitDisplay setting.
    ''' </summary>
    Private Sub UnitDisplayAsIs_Checked()
        UnitDisplayCustomGrid.IsEnabled = False
        _displayTicket.UnitDisplay = UnitDisplay.AsIs
        UserSetting.UserSettings("SelectedUnitDisplay").IntegerValue = UnitDisplay.AsIs
        UserSetting.UserSettings("SelectedUnitDisplay").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub UnitDisplayFull_Checked()
        UnitDisplayCustomGrid.IsEnabled = False
        _displayTicket.UnitDisplay = UnitDisplay.Full
        UserSetting.UserSettings("SelectedUnitDisplay").IntegerValue = UnitDisplay.Full
        UserSetting.UserSettings("SelectedUnitDisplay").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub UnitDisplayCustom_Checked()
        UnitDisplayCustomGrid.IsEnabled = True
        _displayTicket.UnitDisplay = UnitDisplay.Custom
        UserSetting.UserSettings("SelectedUnitDisplay").IntegerValue = UnitDisplay.Custom
        UserSetting.UserSettings("SelectedUnitDisplay").Update()
        RefreshRecipeDisplay()
    End Sub

    ''' <summary>
    ''' The edit button is enabled only while an item is selected, so the click handler normally
    ''' finds a selection.
    ''' </summary>
    Private Sub UnitDisplayCustomListBox_SelectionChanged()
        If UnitDisplayCustomListBox.SelectedItem Is Nothing Then
            UnitDisplayCustomEditButton.IsEnabled = False
        Else
            UnitDisplayCustomEditButton.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Gets the unit number back from the item's Tag, reads both names, and shows the dialog owned
    ''' by this window. Settings change only if ShowDialog returns True. Cancel or a Nothing result
    ''' leaves everything as it was.
    ''' </summary>
    Private Sub UnitDisplayCustomEditButton_Click()
        If UnitDisplayCustomListBox.SelectedItem IsNot Nothing Then
            Dim lbi As ListBoxItem = DirectCast(UnitDisplayCustomListBox.SelectedItem, ListBoxItem)
            Dim UnitNumber As Integer = CInt(lbi.Tag)
            Dim UnitSingular As String = Quantity.UnitStringSingular(UnitNumber)
            Dim UnitSingularSetting As String = "UnitDisplay " & UnitSingular
            Dim UnitPluralSetting As String = "UnitDisplayPlural " & UnitSingular
            If UserSetting.UserSettings.ContainsKey(UnitSingularSetting) _
            AndAlso UserSetting.UserSettings.ContainsKey(UnitPluralSetting) Then
                Dim singular As String = UserSetting.UserSettings(UnitSingularSetting).TextValue
                Dim plural As String = UserSetting.UserSettings(UnitPluralSetting).TextValue
                Dim EditDialog As New CustomUnitEditDialog(singular, plural, UnitNumber)
                EditDialog.Owner = Me
                If EditDialog.ShowDialog() Then
                    ' Text that is blank after trimming falls back to the built-in singular name.
                    ' For example, "  " trims to length 0, so UnitStringSingular(UnitNumber) is
                    ' stored. The plural below falls back to UnitStringPlural in the same way.
                    UserSetting.UserSettings(UnitSingularSetting).TextValue = _
                        If(EditDialog.SingularUnitTextBox.Text.Trim().Length > 0, _
                           EditDialog.SingularUnitTextBox.Text.Trim(), _
                           Quantity.UnitStringSingular(UnitNumber))
                    UserSetting.UserSettings(UnitSingularSetting).Update()

                    UserSetting.UserSettings(UnitPluralSetting).TextValue = _
                        If(EditDialog.PluralUnitTextBox.Text.Trim().Length > 0, _
                           EditDialog.PluralUnitTextBox.Text.Trim(), _
                           Quantity.UnitStringPlural(UnitNumber))
                    UserSetting.UserSettings(UnitPluralSetting).Update()

                    ' The item text is rebuilt in the same format PopulateUnitDisplayCustomListBox
                    ' uses, so an edited item looks like the ones loaded at startup.
                    Dim ItemText As String = _
                        StrConv(UnitSingular, VbStrConv.ProperCase) _
                        & ": " & UserSetting.UserSettings(UnitSingularSetting).TextValue
                    If UserSetting.UserSettings(UnitSingularSetting).TextValue _
                    <> UserSetting.UserSettings(UnitPluralSetting).TextValue Then
                        ItemText = ItemText & ", " _
                            & UserSetting.UserSettings(UnitPluralSetting).TextValue
                    End If
                    lbi.Content = ItemText


                    RefreshRecipeDisplay()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' One checkbox controls all four section headings, on the ticket and in the four stored
    ''' settings. The Unchecked handler clears the same four.
    ''' </summary>
    Private Sub ShowSectionHeadings_Checked()
        _displayTicket.ShowIngredientsHeading = True
        _displayTicket.ShowDirectionsHeading = True
        _displayTicket.ShowVariationsHeading = True
        _displayTicket.ShowNotesHeading = True

        UserSetting.UserSettings("ShowIngredientsHeading").BooleanValue = True
        UserSetting.UserSettings("ShowIngredientsHeading").Update()
        UserSetting.UserSettings("ShowDirectionsHeading").BooleanValue = True
        UserSetting.UserSettings("ShowDirectionsHeading").Update()
        UserSetting.UserSettings("ShowVariationsHeading").BooleanValue = True
        UserSetting.UserSettings("ShowVariationsHeading").Update()
        UserSetting.UserSettings("ShowNotesHeading").BooleanValue = True
        UserSetting.UserSettings("ShowNotesHeading").Update()

        RefreshRecipeDisplay()
    End Sub

    Private Sub ShowSectionHeadings_Unchecked()
        _displayTicket.ShowIngredientsHeading = False
        _displayTicket.ShowDirectionsHeading = False
        _displayTicket.ShowVariationsHeading = False
        _displayTicket.ShowNotesHeading = False

        UserSetting.UserSettings("ShowIngredientsHeading").BooleanValue = False
        UserSetting.UserSettings("ShowIngredientsHeading").Update()
        UserSetting.UserSettings("ShowDirectionsHeading").BooleanValue = False
        UserSetting.UserSettings("ShowDirectionsHeading").Update()
        UserSetting.UserSettings("ShowVariationsHeading").BooleanValue = False
        UserSetting.UserSettings("ShowVariationsHeading").Update()
        UserSetting.UserSettings("ShowNotesHeading").BooleanValue = False
        UserSetting.UserSettings("ShowNotesHeading").Update()

        RefreshRecipeDisplay()
End Sub

    ''' <summary>
    ''' Same pattern as the other checkbox pairs: set the ticket field, store the matching Boolean
    ''' setting, and redraw.
    ''' </summary>
    Private Sub DescriptionItalic_Checked()
        _displayTicket.DescriptionItalic = True
        UserSetting.UserSettings("DescriptionItalic").BooleanValue = True
        UserSetting.UserSettings("DescriptionItalic").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub DescriptionItalic_Unchecked()
        _displayTicket.DescriptionItalic = False
        UserSetting.UserSettings("DescriptionItalic").BooleanValue = False
        UserSetting.UserSettings("DescriptionItalic").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub HighlightIngredients_Checked()
        _displayTicket.HighlightIngredients = True
        UserSetting.UserSettings("HighlightIngredients").BooleanValue = True
        UserSetting.UserSettings("HighlightIngredients").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub HighlightIngredients_Unchecked()
        _displayTicket.HighlightIngredients = False
        UserSetting.UserSettings("HighlightIngredients").BooleanValue = False
        UserSetting.UserSettings("HighlightIngredients").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub IngredientsBold_Checked()
        _displayTicket.IngredientsBold = True
        UserSetting.UserSettings("IngredientsBold").BooleanValue = True
        UserSetting.UserSettings("IngredientsBold").Update()
        RefreshRecipeDisplay()
    End Sub

    Private Sub IngredientsBold_Unchecked()
        _displayTicket.IngredientsBold = False
        UserSetting.UserSettings("IngredientsBold").BooleanValue = False
        UserSetting.UserSettings("IngredientsBold").Update()
        RefreshRecipeDisplay()
    End Sub

    ''' <summary>
    ''' Only stores the preference. It is not part of the DisplayTicket, so no redraw follows.
    ''' </summary>
    Private Sub CheckForUpdatesAutomatically_Checked()
        UserSetting.UserSettings("CheckForUpdatesAutomatically").BooleanValue = True
        UserSetting.UserSettings("CheckForUpdatesAutomatically").Update()
    End Sub

    Private Sub CheckForUpdatesAutomatically_Unchecked()
        UserSetting.UserSettings("CheckForUpdatesAutomatically").BooleanValue = False
        UserSetting.UserSettings("CheckForUpdatesAutomatically").Update()
    End Sub
End Class
