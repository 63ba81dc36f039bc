''' <summary>
''' A named set of the colours the recipe is displayed in. Built-in schemes are read-only: they
''' can be viewed and copied, not edited or deleted. The Shared dictionary holds every scheme,
''' loaded by Initialize.
''' </summary>
Public Class ColorScheme

    Private Shared _colorSchemes As New Dictionary(Of Integer, ColorScheme)

    Public Property ColorSchemeID As Integer

    Public Property Name As String

    Public Property IsReadOnly As Boolean

    ''' <summary>
    ''' The recipe name.
    ''' </summary>
    Public Property NameColor As SchemeColor

    ''' <summary>
    ''' The section headings (Ingredients, Directions, ...).
    ''' </summary>
    Public Property HeadingColor As SchemeColor

    ''' <summary>
    ''' The headings inside the information box.
    ''' </summary>
    Public Property InformationHeadingColor As SchemeColor

    Public Property TextColor As SchemeColor

    ''' <summary>
    ''' The ingredients highlighted in the directions.
    ''' </summary>
    Public Property IngredientHighlightColor As SchemeColor

    ''' <summary>
    ''' The page background.
    ''' </summary>
    Public Property BackgroundColor As SchemeColor

    Public Property InformationBoxBorderColor As SchemeColor

    ''' <summary>
    ''' ColorSchemeID to scheme, in ID order as loaded.
    ''' </summary>
    Public Shared ReadOnly Property ColorSchemes As Dictionary(Of Integer, ColorScheme)
        Get
            Return _colorSchemes
        End Get
    End Property

    ''' <summary>
    ''' Clears the cache and loads it from the ColorScheme table.
    ''' </summary>
    Public Shared Sub Initialize()
        _colorSchemes.Clear()
        Using cmd = Common.SettingsDatabase.GetSqliteCommand("SELECT ColorSchemeID, Name, IsReadOnly, NameColor, HeadingColor, InformationHeadingColor, TextColor, IngredientHighlightColor, BackgroundColor, InformationBoxBorderColor FROM ColorScheme ORDER BY ColorSchemeID")
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    Dim cs = New ColorScheme With {
                        .ColorSchemeID = rdr.GetInt32(0),
                        .Name = rdr.GetString(1),
                        .IsReadOnly = (rdr.GetString(2) = "True"),
                        .NameColor = New SchemeColor(rdr.GetString(3)),
                        .HeadingColor = New SchemeColor(rdr.GetString(4)),
                        .InformationHeadingColor = New SchemeColor(rdr.GetString(5)),
                        .TextColor = New SchemeColor(rdr.GetString(6)),
                        .IngredientHighlightColor = New SchemeColor(rdr.GetString(7)),
                        .BackgroundColor = New SchemeColor(rdr.GetString(8)),
                        .InformationBoxBorderColor = New SchemeColor(rdr.GetString(9))}
                    _colorSchemes.Add(cs.ColorSchemeID, cs)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A detached working copy with the same ColorSchemeID; editing it leaves this scheme alone.
    ''' </summary>
    Public Function Copy() As ColorScheme
        Dim cs = New ColorScheme With {.ColorSchemeID = ColorSchemeID, .IsReadOnly = IsReadOnly}
        cs.CopyFrom(Me)
        Return cs
    End Function

    ''' <summary>
    ''' Takes the name and the colours of the source, not its ID.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As ColorScheme)
        Name = source.Name
        NameColor = source.NameColor.Clone()
        HeadingColor = source.HeadingColor.Clone()
        InformationHeadingColor = source.InformationHeadingColor.Clone()
        TextColor = source.TextColor.Clone()
        IngredientHighlightColor = source.IngredientHighlightColor.Clone()
        BackgroundColor = source.BackgroundColor.Clone()
        InformationBoxBorderColor = source.InformationBoxBorderColor.Clone()
    End Sub

    ''' <summary>
    ''' Stores this scheme as a new, editable user scheme under a new ColorSchemeID and adds it
    ''' to ColorSchemes.
    ''' </summary>
    Public Sub Insert()
        IsReadOnly = False
        ColorSchemeID = CInt(Common.SettingsDatabase.ExecuteScalar("INSERT INTO ColorScheme (Name, IsReadOnly, NameColor, HeadingColor, InformationHeadingColor, TextColor, IngredientHighlightColor, BackgroundColor, InformationBoxBorderColor) VALUES (@p0, 'False', @p1, @p2, @p3, @p4, @p5, @p6, @p7); SELECT last_insert_rowid()",
            Name, NameColor.ToString(), HeadingColor.ToString(), InformationHeadingColor.ToString(), TextColor.ToString(),
            IngredientHighlightColor.ToString(), BackgroundColor.ToString(), InformationBoxBorderColor.ToString()))
        _colorSchemes.Add(ColorSchemeID, Me)
    End Sub

    ''' <summary>
    ''' Writes the name and the colours.
    ''' </summary>
    Public Sub Update()
        Common.SettingsDatabase.ExecuteScalar("UPDATE ColorScheme SET Name = @p0, NameColor = @p1, HeadingColor = @p2, InformationHeadingColor = @p3, TextColor = @p4, IngredientHighlightColor = @p5, BackgroundColor = @p6, InformationBoxBorderColor = @p7 WHERE ColorSchemeID = @p8",
            Name, NameColor.ToString(), HeadingColor.ToString(), InformationHeadingColor.ToString(), TextColor.ToString(),
            IngredientHighlightColor.ToString(), BackgroundColor.ToString(), InformationBoxBorderColor.ToString(), ColorSchemeID)
    End Sub

    ''' <summary>
    ''' Deletes the scheme and removes it from ColorSchemes, unless it is a built-in (read-only)
    ''' scheme, which stays.
    ''' </summary>
    Public Sub DeleteIfNotPersistent()
        If Not IsReadOnly Then
            Common.SettingsDatabase.ExecuteScalar("DELETE FROM ColorScheme WHERE ColorSchemeID = @p0", ColorSchemeID)
            _colorSchemes.Remove(ColorSchemeID)
        End If
    End Sub

End Class
