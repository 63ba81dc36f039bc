''' <summary>
''' A named set of the fonts, sizes and spacings the recipe is displayed in (WPF units). Built-in
''' styles are read-only: they can be viewed and copied, not edited or deleted. The Shared
''' dictionary holds every style, loaded by Initialize.
''' </summary>
Public Class Style

    Private Shared _styles As New Dictionary(Of Integer, Style)

    Public Property StyleID As Integer

    Public Property Name As String

    Public Property IsReadOnly As Boolean

    Public Property NameFontFamily As FontFamily

    Public Property HeadingFontFamily As FontFamily

    Public Property TextFontFamily As FontFamily

    Public Property NameFontSize As Double

    Public Property HeadingFontSize As Double

    Public Property TextFontSize As Double

    ''' <summary>
    ''' The space above each section (Ingredients, Directions, ...).
    ''' </summary>
    Public Property SectionSpacing As Double

    ''' <summary>
    ''' The space above each category group of the information column.
    ''' </summary>
    Public Property CategorySpacing As Double

    Public Property ParagraphSpacing As Double

    ''' <summary>
    ''' The width of the ingredient quantity column.
    ''' </summary>
    Public Property QuantityColumnWidth As Double

    ''' <summary>
    ''' StyleID to style, in ID order as loaded.
    ''' </summary>
    Public Shared ReadOnly Property Styles As Dictionary(Of Integer, Style)
        Get
            Return _styles
        End Get
    End Property

    ''' <summary>
    ''' Clears the cache and loads it from the Style table.
    ''' </summary>
    Public Shared Sub Initialize()
        _styles.Clear()
        Using cmd = Common.SettingsDatabase.GetSqliteCommand("SELECT StyleID, Name, IsReadOnly, NameFontFamily, HeadingFontFamily, TextFontFamily, NameFontSize, HeadingFontSize, TextFontSize, SectionSpacing, CategorySpacing, ParagraphSpacing, QuantityColumnWidth FROM Style ORDER BY StyleID")
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    Dim s = New Style With {
                        .StyleID = rdr.GetInt32(0),
                        .Name = rdr.GetString(1),
                        .IsReadOnly = (rdr.GetString(2) = "True"),
                        .NameFontFamily = New FontFamily(rdr.GetString(3)),
                        .HeadingFontFamily = New FontFamily(rdr.GetString(4)),
                        .TextFontFamily = New FontFamily(rdr.GetString(5)),
                        .NameFontSize = rdr.GetDouble(6),
                        .HeadingFontSize = rdr.GetDouble(7),
                        .TextFontSize = rdr.GetDouble(8),
                        .SectionSpacing = rdr.GetDouble(9),
                        .CategorySpacing = rdr.GetDouble(10),
                        .ParagraphSpacing = rdr.GetDouble(11),
                        .QuantityColumnWidth = rdr.GetDouble(12)}
                    _styles.Add(s.StyleID, s)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A detached working copy with the same StyleID; editing it leaves this style alone.
    ''' </summary>
    Public Function Copy() As Style
        Dim s = New Style With {.StyleID = StyleID, .IsReadOnly = IsReadOnly}
        s.CopyFrom(Me)
        Return s
    End Function

    ''' <summary>
    ''' Takes the name, fonts, sizes and spacings of the source, not its ID.
    ''' </summary>
    Public Sub CopyFrom(ByVal source As Style)
        Name = source.Name
        NameFontFamily = source.NameFontFamily
        HeadingFontFamily = source.HeadingFontFamily
        TextFontFamily = source.TextFontFamily
        NameFontSize = source.NameFontSize
        HeadingFontSize = source.HeadingFontSize
        TextFontSize = source.TextFontSize
        SectionSpacing = source.SectionSpacing
        CategorySpacing = source.CategorySpacing
        ParagraphSpacing = source.ParagraphSpacing
        QuantityColumnWidth = source.QuantityColumnWidth
    End Sub

    ''' <summary>
    ''' Stores this style as a new, editable user style under a new StyleID and adds it to Styles.
    ''' </summary>
    Public Sub Insert()
        IsReadOnly = False
        StyleID = CInt(Common.SettingsDatabase.ExecuteScalar("INSERT INTO Style (Name, IsReadOnly, NameFontFamily, HeadingFontFamily, TextFontFamily, NameFontSize, HeadingFontSize, TextFontSize, SectionSpacing, CategorySpacing, ParagraphSpacing, QuantityColumnWidth) VALUES (@p0, 'False', @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10); SELECT last_insert_rowid()",
            Name, NameFontFamily.Source, HeadingFontFamily.Source, TextFontFamily.Source, NameFontSize, HeadingFontSize, TextFontSize,
            SectionSpacing, CategorySpacing, ParagraphSpacing, QuantityColumnWidth))
        _styles.Add(StyleID, Me)
    End Sub

    ''' <summary>
    ''' Writes the name, fonts, sizes and spacings.
    ''' </summary>
    Public Sub Update()
        Common.SettingsDatabase.ExecuteScalar("UPDATE Style SET Name = @p0, NameFontFamily = @p1, HeadingFontFamily = @p2, TextFontFamily = @p3, NameFontSize = @p4, HeadingFontSize = @p5, TextFontSize = @p6, SectionSpacing = @p7, CategorySpacing = @p8, ParagraphSpacing = @p9, QuantityColumnWidth = @p10 WHERE StyleID = @p11",
            Name, NameFontFamily.Source, HeadingFontFamily.Source, TextFontFamily.Source, NameFontSize, HeadingFontSize, TextFontSize,
            SectionSpacing, CategorySpacing, ParagraphSpacing, QuantityColumnWidth, StyleID)
    End Sub

    ''' <summary>
    ''' Deletes the style and removes it from Styles, unless it is a built-in (read-only) style.
    ''' </summary>
    Public Sub DeleteIfNotReadOnly()
        If Not IsReadOnly Then
            Common.SettingsDatabase.ExecuteScalar("DELETE FROM Style WHERE StyleID = @p0", StyleID)
            _styles.Remove(StyleID)
        End If
    End Sub

End Class
