Imports QuabeLix.Database.Settings

''' <summary>
''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
''' test gets its own folder and settings database.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ' Every key the program reads or updates without inserting it first (the settings keys marked
    ' pre-existing); the program inserts only DisplayTimeFormat, EditTimeFormat and
    ' RecipeListItemTemplate itself.
    Private Shared ReadOnly PreExistingKeys As String() = {
        "SelectedColorSchemeID", "SelectedStyleID", "SelectedUnitDisplay",
        "ShowIngredientsHeading", "ShowDirectionsHeading", "ShowVariationsHeading", "ShowNotesHeading",
        "DescriptionItalic", "HighlightIngredients", "IngredientsBold", "CheckForUpdatesAutomatically",
        "MainWindowLeft", "MainWindowTop", "MainWindowWidth", "MainWindowHeight", "MainWindowIsMaximized",
        "ViewWeeklyPlanner", "RecipeView", "RecipeEditDialogHeight", "RecipeEditDialogWidth", "Value1"}

    ''' <summary>
    ''' A new GUID for each instance keeps the folders of different tests apart; Dispose removes
    ''' this folder again.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>
    ''' A fresh Settings.db, loaded as at start-up.
    ''' </summary>
    Public Sub New()
        ' The database is opened before the settings are loaded; the reload test repeats the same
        ' two calls in the same order.
        Common.Initialize(_folder)
        UserSetting.Initialize()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The database is closed before its folder is deleted, and True deletes the files inside
        ' the folder as well.
        Common.Close()
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub NewSettingsDatabaseAnswersEveryPreExistingKey()
        ' Collecting every absent key, rather than asserting key by key, makes a failure list all
        ' the missing keys at once.
        Dim missing = PreExistingKeys.Where(Function(k) Not UserSetting.UserSettings.ContainsKey(k))
        Assert.Empty(missing)

        ' The selections point at the built-in style and colour scheme.
        Dim db = Common.SettingsDatabase
        ' CStr compares the text form of the stored value with "True", and @p0 takes the setting's
        ' integer value as the row's ID.
        Assert.Equal("True", CStr(db.ExecuteScalar("SELECT IsReadOnly FROM Style WHERE StyleID = @p0",
                                              UserSetting.UserSettings("SelectedStyleID").IntegerValue)))
        Assert.Equal("True", CStr(db.ExecuteScalar("SELECT IsReadOnly FROM ColorScheme WHERE ColorSchemeID = @p0",
                                              UserSetting.UserSettings("SelectedColorSchemeID").IntegerValue)))
        Assert.Equal("page", UserSetting.UserSettings("RecipeView").TextValue)
        ' Value1 must exist but holds empty text.
        Assert.Equal("", UserSetting.UserSettings("Value1").TextValue)
    End Sub

    <Fact>
    Public Sub NewSettingsDatabaseHoldsTheCustomNamesOfEveryUnit()
        ' The keys that Display Options and the Custom unit display build, first holding the
        ' built-in names.
        For unit = 1 To 56
            ' Each singular name S forms both keys, "UnitDisplay S" and "UnitDisplayPlural S"; the
            ' plural name is only the value of the second key.
            Dim singular = Quantity.UnitStringSingular(unit)
            Assert.Equal(singular, UserSetting.UserSettings("UnitDisplay " & singular).TextValue)
            Assert.Equal(Quantity.UnitStringPlural(unit), UserSetting.UserSettings("UnitDisplayPlural " & singular).TextValue)
        Next
    End Sub

    <Fact>
    Public Sub InsertedAndUpdatedSettingsSurviveAReload()
        ' As the start-up inserts its defaults and the windows write their settings.
        Dim inserted = New UserSetting("DisplayTimeFormat") With {.TextValue = "DHrMin"}
        ' Insert adds a key that the fresh database lacks; the lines below use Update on keys
        ' already loaded.
        inserted.Insert()
        Dim settings = UserSetting.UserSettings
        ' An integer, a double, a Boolean and a text value are each written, so the reload checks
        ' every typed accessor.
        settings("SelectedUnitDisplay").IntegerValue = 2
        settings("SelectedUnitDisplay").Update()
        settings("MainWindowWidth").DoubleValue = 812.5
        settings("MainWindowWidth").Update()
        settings("ViewWeeklyPlanner").BooleanValue = False
        settings("ViewWeeklyPlanner").Update()
        settings("RecipeView").TextValue = "scroll"
        settings("RecipeView").Update()

        ' Closing, reopening the same folder and reloading makes the values come back from the
        ' file, and settings is then fetched again rather than reusing the earlier reference.
        Common.Close()
        Common.Initialize(_folder)
        UserSetting.Initialize()

        settings = UserSetting.UserSettings
        Assert.Equal("DHrMin", settings("DisplayTimeFormat").TextValue)
        Assert.Equal(2, settings("SelectedUnitDisplay").IntegerValue)
        Assert.Equal(812.5, settings("MainWindowWidth").DoubleValue)
        Assert.False(settings("ViewWeeklyPlanner").BooleanValue)
        ' ShowNotesHeading was never changed, so it shows that an untouched value still reads True
        ' after the reload.
        Assert.True(settings("ShowNotesHeading").BooleanValue)
        Assert.Equal("scroll", settings("RecipeView").TextValue)
    End Sub

End Class
