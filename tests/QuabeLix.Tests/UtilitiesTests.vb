''' <summary>
''' Tests the shared helpers: the undo provider's ordering and descriptions, time formatting and
''' parsing, sorted inserts into the observable collection, and lookup of unit words. The undo test
''' runs its commands through a shared log, so the order in which redo and undo functions run can be
''' checked in one comparison. Each time case formats minutes and parses the text back, so every
''' format must be readable by TryParseTime. The unit tests cover numbers 1 to 56 and require every
''' singular and plural name to map back to its own number.
''' </summary>
Public Class UtilitiesTests

    ''' <summary>
    ''' The name serves as both the state handed to the functions and the description; each function
    ''' appends "redo name" or "undo name" to the log and returns the state unchanged.
    ''' </summary>
    Private Shared Function Logged(name As String, log As List(Of String)) As EditCommand
        Return New EditCommand(name, name,
                               Function(s)
                                   log.Add("redo " & CStr(s))
                                   Return s
                               End Function,
                               Function(s)
                                   log.Add("undo " & CStr(s))
                                   Return s
                               End Function)
    End Function

    ''' <summary>
    ''' The import is recorded as the main window builds it, and a meal planner command whose undo
    ''' and redo functions record a new command, as the panel's functions do.
    ''' </summary>
    <Fact>
    Public Sub UndoAndRedoKeepOrderAndIgnoreRecordingWhileRunning()
        Dim log As New List(Of String)
        Dim provider As New UndoProvider
        ' The two import commands are grouped and wrapped with a refresh command, so undo runs a2,
        ' a1 and then refresh, while redo runs a1, a2 and then refresh.
        Dim import = New MultiEditCommand(New List(Of IEditCommand) From {Logged("a1", log), Logged("a2", log)}, "Import Recipes")
        provider.AddEditCommand(New RefreshEditCommand(import, Logged("refresh", log)))
        ' The state starts at 1 and undo returns s + 1, so the later redo receives 2, giving
        ' "remove 1" and then "add 2". Both functions record a new command while they run, and
        ' "again" never appears in the log.
        Dim planner As New EditCommand(1, "Add Recipe to Calendar",
                                       Function(s)
                                           log.Add("add " & s)
                                           provider.AddEditCommand(Logged("again", log))
                                           Return s
                                       End Function,
                                       Function(s)
                                           log.Add("remove " & s)
                                           provider.AddEditCommand(Logged("again", log))
                                           Return s + 1
                                       End Function)
        provider.AddEditCommand(planner)
        Assert.Equal("Add Recipe to Calendar", provider.GetUndoDescription)
        Assert.False(provider.CanRedo)

        ' Recording during this undo neither adds an undo entry nor clears the redo: the undo
        ' description falls back to the import, and the redo description stays the planner's.
        provider.Undo()
        Assert.Equal("Import Recipes", provider.GetUndoDescription)
        Assert.Equal("Add Recipe to Calendar", provider.GetRedoDescription)
        provider.Undo()
        Assert.False(provider.CanUndo)
        Assert.Equal("Import Recipes", provider.GetRedoDescription)

        provider.Redo()
        provider.Redo()
        Assert.False(provider.CanRedo)
        Assert.Equal("Add Recipe to Calendar", provider.GetUndoDescription)
        ' The log holds each run in order, with no entry for the "again" commands.
        Assert.Equal({"remove 1", "undo a2", "undo a1", "undo refresh", "redo a1", "redo a2", "redo refresh", "add 2"}, log)

        provider.Undo()
        Assert.True(provider.CanRedo)
        ' Recording a new command after an undo clears the redo.
        provider.AddEditCommand(Logged("new", log))
        Assert.False(provider.CanRedo)
        Assert.Equal("new", provider.GetUndoDescription)
    End Sub

    <Theory>
    <InlineData(Time.TimeFormat.DaysHoursMinutes, 151, "2 Hrs, 31 Minutes")>
    <InlineData(Time.TimeFormat.DaysHoursMinutes, 1501, "1 Day, 1 Hr, 1 Minute")>
    <InlineData(Time.TimeFormat.DaysHoursMinutes, 0, "0 Minutes")>
    <InlineData(Time.TimeFormat.DHrMin, 91, "1hr31min")>
    <InlineData(Time.TimeFormat.DHrMin, 2940, "2d1hr")>
    <InlineData(Time.TimeFormat.Colon, 151, "2:31")>
    <InlineData(Time.TimeFormat.Colon, 1445, "24:05")>
    Public Sub FormattedTimesReadBack(format As Time.TimeFormat, minutes As Integer, text As String)
        ' Examples: 1501 = 1440 + 60 + 1, giving "1 Day, 1 Hr, 1 Minute" with singular labels;
        ' 2940 = 2 × 1440 + 60 gives "2d1hr", with the zero minutes left out; the Colon format
        ' keeps 1445 as "24:05" without forming days.
        Assert.Equal(text, Time.FormatTime(minutes, format))
        Dim parsed As Integer
        Assert.True(Time.TryParseTime(text, parsed))
        Assert.Equal(minutes, parsed)
    End Sub

    <Theory>
    <InlineData("90", 90)>
    <InlineData("1 hour 30 minutes", 90)>
    <InlineData("1 1/2 hours", 90)>
    <InlineData("1½ hrs.", 90)>
    <InlineData("45 min", 45)>
    <InlineData("2 hours and 15 mins", 135)>
    <InlineData("0.5 days", 720)>
    Public Sub FreeTextTimesAreRead(text As String, minutes As Integer)
        Dim parsed As Integer
        ' A bare number reads as minutes, and fractions, "½", periods and "and" are accepted; for
        ' example, 0.5 days is 0.5 × 1440 = 720.
        Assert.True(Time.TryParseTime(text, parsed))
        Assert.Equal(minutes, parsed)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("about 1 hour")>
    <InlineData("1 hr 30 cups")>
    <InlineData("1:75")>
    Public Sub UnreadableTimesAreRejected(text As String)
        ' Starting at -7 shows that a failed parse leaves the ByRef argument unchanged.
        Dim parsed = -7
        Assert.False(Time.TryParseTime(text, parsed))
        Assert.Equal(-7, parsed)
    End Sub

    <Fact>
    Public Sub SortAndSortedInsertKeepKeyOrder()
        Dim items As New MyObservableCollection(Of String)
        Dim changes As New List(Of NotifyCollectionChangedAction)
        AddHandler items.CollectionChanged, Sub(sender, e) changes.Add(e.Action)

        ' The add and the sort, made between BeginEdit and EndEdit, raise a single Reset.
        items.BeginEdit()
        items.AddRange({"pear", "apple", "fig"})
        items.Sort(Function(s) s, ListSortDirection.Ascending)
        items.EndEdit()
        Assert.Equal({NotifyCollectionChangedAction.Reset}, changes)
        Assert.Equal({"apple", "fig", "pear"}, items)

        ' With the first letter as the key, "fennel" ties with "fig" on "f" and lands after it, so
        ' a new item goes after the existing items with an equal key.
        items.InsertSortedAscending(Function(s) s.Substring(0, 1), "fennel")
        items.InsertSortedAscending(Function(s) s, "zucchini")
        items.InsertSortedAscending(Function(s) s, "almond")
        Assert.Equal({"almond", "apple", "fig", "fennel", "pear", "zucchini"}, items)

        ' A sort outside an edit also reports Reset, and a full-string key now puts "fig" before
        ' "fennel".
        items.Sort(Function(s) s, ListSortDirection.Descending)
        Assert.Equal({"zucchini", "pear", "fig", "fennel", "apple", "almond"}, items)
        Assert.Equal(NotifyCollectionChangedAction.Reset, changes.Last())
    End Sub

    <Theory>
    <InlineData("t", 1)>
    <InlineData("T", 2)>
    <InlineData("T.", 2)>
    <InlineData("tbsp", 2)>
    <InlineData("Fl. Oz.", 7)>
    <InlineData("pk", 21)>
    <InlineData("onion", 0)>
    Public Sub UnitWordsAreRecognised(word As String, unit As Integer)
        ' Case matters here: "t" is unit 1, while "T", "T." and "tbsp" are all unit 2. A word that
        ' is not a unit gives 0.
        Assert.Equal(unit, Quantity.FindUnit(word))
    End Sub

    ''' <summary>
    ''' The singular names key the unit display settings, so no name may stand for another unit.
    ''' </summary>
    <Fact>
    Public Sub EveryUnitNameFindsItsUnit()
        For unit = 1 To 56
            ' Both the singular and the plural name must lead back to the same unit number.
            Assert.Equal(unit, Quantity.FindUnit(Quantity.UnitStringSingular(unit)))
            Assert.Equal(unit, Quantity.FindUnit(Quantity.UnitStringPlural(unit)))
        Next
    End Sub

End Class
