''' <summary>
''' Builds the FlowDocument of one recipe for the recipe pane and the print preview, in the fonts,
''' sizes and spacings of the ticket's style and the colours of its colour scheme. The name, the
''' ingredients and the directions are always shown; the description, variations, notes, photos,
''' section headings and information column follow the ticket's flags.
''' </summary>
Public Class RecipeDisplay

    ''' <summary>
    ''' A column wider than any page, so that the page viewer and the print paginator lay the text
    ''' out in one column spanning the page width.
    ''' </summary>
    Private Const WideColumnWidth As Double = 100000

    ''' <summary>Photos are scaled down to at most this height, so one photo never fills a page.</summary>
    Private Const PhotoMaxHeight As Double = 320

    Private _displayTicket As DisplayTicket

    ''' <summary>The style and colour scheme of the document being built.</summary>
    Private _style As QuabeLix.Database.Settings.Style
    Private _colorScheme As ColorScheme

#Region " Properties "

    ''' <summary>The recipe to show; set before GetFlowDocument is called.</summary>
    Public Property Recipe As Recipe

#End Region

    Public Sub New(ByVal displayTicket As DisplayTicket)
        _displayTicket = displayTicket
    End Sub

#Region " Methods "

    ''' <summary>
    ''' Returns a new document for Recipe on each call, so the caller may hand it to a viewer or a
    ''' paginator. The page padding is the ticket's PageMargin; the page size is left to the viewer
    ''' or to the paginator of the print preview.
    ''' </summary>
    Public Function GetFlowDocument() As FlowDocument

        ' As in RecipeDisplayPanel, the user's selected style and colour scheme stand in only when
        ' the ticket leaves them empty.
        _style = _displayTicket.Style
        _colorScheme = _displayTicket.ColorScheme
        If _style Is Nothing Then
            _style = QuabeLix.Database.Settings.Style.Styles(UserSetting.UserSettings("SelectedStyleID").IntegerValue)
        End If
        If _colorScheme Is Nothing Then
            _colorScheme = ColorScheme.ColorSchemes(UserSetting.UserSettings("SelectedColorSchemeID").IntegerValue)
        End If

        Dim fd As New FlowDocument()
        fd.FontFamily = _style.TextFontFamily
        fd.FontSize = _style.TextFontSize
        fd.Foreground = _colorScheme.TextColor.GetBrush
        fd.Background = _colorScheme.BackgroundColor.GetBrush
        fd.PagePadding = _displayTicket.PageMargin
        fd.ColumnWidth = WideColumnWidth
        fd.TextAlignment = TextAlignment.Left

        Dim nameParagraph As New Paragraph(New Run(Recipe.Name))
        nameParagraph.FontFamily = _style.NameFontFamily
        nameParagraph.FontSize = _style.NameFontSize
        nameParagraph.Foreground = _colorScheme.NameColor.GetBrush
        nameParagraph.Margin = New Thickness(0)
        fd.Blocks.Add(nameParagraph)

        ' With the information column, the sections go in the left cell of a two-column table and
        ' the photos and recipe information in a bordered right cell; without it, all go in the
        ' document itself.
        If _displayTicket.ShowInformationColumn Then
            Dim mainCell As New TableCell()
            mainCell.Padding = New Thickness(0, 0, _style.SectionSpacing, 0)
            AddSections(mainCell.Blocks)

            Dim informationCell As New TableCell()
            informationCell.BorderBrush = _colorScheme.InformationBoxBorderColor.GetBrush
            informationCell.BorderThickness = New Thickness(1)
            informationCell.Padding = New Thickness(_style.CategorySpacing)
            If _displayTicket.ShowPhoto Then
                AddPhotos(informationCell.Blocks)
            End If
            AddInformation(informationCell.Blocks)

            ' The table carries the section spacing below the name, so the first block of each
            ' cell starts at the cell's top.
            For Each cell In New TableCell() {mainCell, informationCell}
                If cell.Blocks.FirstBlock IsNot Nothing Then
                    cell.Blocks.FirstBlock.Margin = New Thickness(0)
                End If
            Next

            Dim row As New TableRow()
            row.Cells.Add(mainCell)
            row.Cells.Add(informationCell)
            Dim rowGroup As New TableRowGroup()
            rowGroup.Rows.Add(row)
            Dim layoutTable As New Table()
            layoutTable.CellSpacing = 0
            layoutTable.Margin = New Thickness(0, _style.SectionSpacing, 0, 0)
            layoutTable.Columns.Add(New TableColumn() With {.Width = New GridLength(2, GridUnitType.Star)})
            layoutTable.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
            layoutTable.RowGroups.Add(rowGroup)
            fd.Blocks.Add(layoutTable)
        Else
            AddSections(fd.Blocks)
        End If

        Return fd
    End Function

    ''' <summary>
    ''' Adds the description, the photos (when they have no information column to go in), the
    ''' ingredients, the directions, the variations and the notes. Empty sections are left out.
    ''' </summary>
    Private Sub AddSections(ByVal blocks As BlockCollection)

        If _displayTicket.ShowDescription Then
            Dim paragraphs = GetParagraphs(Recipe.Description, Nothing)
            For Each p In paragraphs
                If _displayTicket.DescriptionItalic Then
                    p.FontStyle = FontStyles.Italic
                End If
            Next
            AddSection(blocks, Nothing, paragraphs)
        End If

        If _displayTicket.ShowPhoto AndAlso Not _displayTicket.ShowInformationColumn Then
            AddPhotos(blocks)
        End If

        ' The ingredient names found in the ingredient lines are the ones highlighted in the
        ' directions.
        Dim ingredientNames As New List(Of String)
        Dim ingredientsTable = GetIngredientsTable(ingredientNames)
        If ingredientsTable IsNot Nothing Then
            If _displayTicket.ShowIngredientsHeading Then
                blocks.Add(GetHeading("Ingredients"))
                ingredientsTable.Margin = New Thickness(0, _style.ParagraphSpacing, 0, 0)
            Else
                ingredientsTable.Margin = New Thickness(0, _style.SectionSpacing, 0, 0)
            End If
            blocks.Add(ingredientsTable)
        End If

        Dim highlights As List(Of Pair(Of Integer, Integer)) = Nothing
        If _displayTicket.HighlightIngredients AndAlso ingredientNames.Count > 0 AndAlso Not String.IsNullOrEmpty(Recipe.Directions) Then
            highlights = My.Application.MyIngredientParser.FindFirstOccurrences(Recipe.Directions, ingredientNames)
        End If
        AddSection(blocks, If(_displayTicket.ShowDirectionsHeading, "Directions", Nothing), GetParagraphs(Recipe.Directions, highlights))

        If _displayTicket.ShowVariations Then
            AddSection(blocks, If(_displayTicket.ShowVariationsHeading, "Variations", Nothing), GetParagraphs(Recipe.Variations, Nothing))
        End If

        If _displayTicket.ShowNotes Then
            AddSection(blocks, If(_displayTicket.ShowNotesHeading, "Notes", Nothing), GetParagraphs(Recipe.Notes, Nothing))
        End If
    End Sub

    ''' <summary>
    ''' Adds a section's paragraphs under its heading (none when heading is Nothing). The section
    ''' starts SectionSpacing below the one before; its paragraphs are ParagraphSpacing apart.
    ''' </summary>
    Private Sub AddSection(ByVal blocks As BlockCollection, ByVal heading As String, ByVal paragraphs As List(Of Paragraph))
        If paragraphs.Count = 0 Then Return
        If heading IsNot Nothing Then
            blocks.Add(GetHeading(heading))
        End If
        For i = 0 To paragraphs.Count - 1
            If i = 0 AndAlso heading Is Nothing Then
                paragraphs(i).Margin = New Thickness(0, _style.SectionSpacing, 0, 0)
            Else
                paragraphs(i).Margin = New Thickness(0, _style.ParagraphSpacing, 0, 0)
            End If
            blocks.Add(paragraphs(i))
        Next
    End Sub

    Private Function GetHeading(ByVal text As String) As Paragraph
        Dim p As New Paragraph(New Run(text))
        p.FontFamily = _style.HeadingFontFamily
        p.FontSize = _style.HeadingFontSize
        p.Foreground = _colorScheme.HeadingColor.GetBrush
        p.Margin = New Thickness(0, _style.SectionSpacing, 0, 0)
        Return p
    End Function

    ''' <summary>
    ''' One paragraph per non-blank line of text. The ranges in highlights (start and length in
    ''' text, sorted, not overlapping) are set in the ingredient highlight colour, and in bold when
    ''' IngredientsBold; a range that runs over a line break is left plain.
    ''' </summary>
    Private Function GetParagraphs(ByVal text As String, ByVal highlights As List(Of Pair(Of Integer, Integer))) As List(Of Paragraph)
        Dim result As New List(Of Paragraph)
        If String.IsNullOrEmpty(text) Then Return result
        If highlights Is Nothing Then highlights = New List(Of Pair(Of Integer, Integer))

        Dim lineStart = 0
        Dim h = 0
        While lineStart <= text.Length
            Dim lineEnd = text.IndexOf(vbLf, lineStart)
            If lineEnd < 0 Then lineEnd = text.Length
            Dim contentEnd = lineEnd
            If contentEnd > lineStart AndAlso text(contentEnd - 1) = vbCr Then contentEnd -= 1

            If text.Substring(lineStart, contentEnd - lineStart).Trim().Length > 0 Then
                Dim p As New Paragraph()
                Dim position = lineStart
                While h < highlights.Count AndAlso highlights(h).First + highlights(h).Second <= contentEnd
                    If highlights(h).First >= position Then
                        p.Inlines.Add(New Run(text.Substring(position, highlights(h).First - position)))
                        p.Inlines.Add(GetHighlightRun(text.Substring(highlights(h).First, highlights(h).Second)))
                        position = highlights(h).First + highlights(h).Second
                    End If
                    h += 1
                End While
                p.Inlines.Add(New Run(text.Substring(position, contentEnd - position)))
                result.Add(p)
            End If

            lineStart = lineEnd + 1
        End While
        Return result
    End Function

    Private Function GetHighlightRun(ByVal text As String) As Run
        Dim r As New Run(text)
        r.Foreground = _colorScheme.IngredientHighlightColor.GetBrush
        If _displayTicket.IngredientsBold Then
            r.FontWeight = FontWeights.Bold
        End If
        Return r
    End Function

    ''' <summary>
    ''' A two-column table of the ingredient lines, split by the ingredient parser: the quantity in
    ''' a column QuantityColumnWidth wide, then the unit as the ticket's UnitDisplay asks and the
    ''' rest of the line, its ingredient name in bold when IngredientsBold. Adds the ingredient
    ''' names found to ingredientNames. Returns Nothing when there are no ingredients.
    ''' </summary>
    Private Function GetIngredientsTable(ByVal ingredientNames As List(Of String)) As Table
        If String.IsNullOrEmpty(Recipe.Ingredients) Then Return Nothing

        Dim rowGroup As New TableRowGroup()
        For Each line In Recipe.Ingredients.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            If line.Trim().Length = 0 Then Continue For
            Dim parsed = My.Application.MyIngredientParser.ParseLine(line)

            Dim textParagraph As New Paragraph()
            Dim unit = GetUnitText(parsed)
            If unit.Length > 0 Then
                textParagraph.Inlines.Add(New Run(unit & " "))
            End If
            Dim text = parsed.Text.Trim()
            Dim position = 0
            If parsed.IngredientName.Length > 0 Then
                If Not ingredientNames.Contains(parsed.IngredientName) Then
                    ingredientNames.Add(parsed.IngredientName)
                End If
                If _displayTicket.IngredientsBold Then
                    Dim found = My.Application.MyIngredientParser.FindFirstOccurrences(text, New String() {parsed.IngredientName})
                    If found.Count > 0 Then
                        textParagraph.Inlines.Add(New Run(text.Substring(0, found(0).First)))
                        textParagraph.Inlines.Add(New Run(text.Substring(found(0).First, found(0).Second)) With {.FontWeight = FontWeights.Bold})
                        position = found(0).First + found(0).Second
                    End If
                End If
            End If
            textParagraph.Inlines.Add(New Run(text.Substring(position)))
            textParagraph.Margin = New Thickness(0)

            Dim row As New TableRow()
            row.Cells.Add(New TableCell(New Paragraph(New Run(parsed.QuantityText)) With {.Margin = New Thickness(0)}))
            row.Cells.Add(New TableCell(textParagraph))
            rowGroup.Rows.Add(row)
        Next
        If rowGroup.Rows.Count = 0 Then Return Nothing

        Dim t As New Table()
        t.CellSpacing = 0
        t.Columns.Add(New TableColumn() With {.Width = New GridLength(_style.QuantityColumnWidth)})
        t.Columns.Add(New TableColumn() With {.Width = New GridLength(1, GridUnitType.Star)})
        t.RowGroups.Add(rowGroup)
        Return t
    End Function

    ''' <summary>
    ''' The unit of an ingredient line: as written (AsIs), the built-in singular or plural name
    ''' (Full), or the user's names from the "UnitDisplay &lt;unit&gt;" and "UnitDisplayPlural
    ''' &lt;unit&gt;" settings (Custom; the built-in name when the unit has none). A line whose
    ''' unit is not a known one keeps the unit as written.
    ''' </summary>
    Private Function GetUnitText(ByVal parsed As ParsedIngredient) As String
        If _displayTicket.UnitDisplay = UnitDisplay.AsIs OrElse parsed.Unit = 0 Then
            Return parsed.UnitText
        End If
        Dim singular = Quantity.UnitStringSingular(parsed.Unit)
        Dim isPlural = GetQuantityValue(parsed.QuantityText) > 1
        If _displayTicket.UnitDisplay = UnitDisplay.Custom Then
            Dim key = If(isPlural, "UnitDisplayPlural ", "UnitDisplay ") & singular
            If UserSetting.UserSettings.ContainsKey(key) Then
                Return UserSetting.UserSettings(key).TextValue
            End If
        End If
        Return If(isPlural, Quantity.UnitStringPlural(parsed.Unit), singular)
    End Function

    ''' <summary>
    ''' The amount of a quantity text, to choose between singular and plural unit names: "1 1/2"
    ''' gives 1.5, "2½" 2.5, and a range such as "1-2" its upper end. Parts that are no number
    ''' count as 0.
    ''' </summary>
    Private Shared Function GetQuantityValue(ByVal quantityText As String) As Double
        Dim parts = quantityText.Split("-"c)
        Dim value As Double = 0
        For Each token In parts(parts.Length - 1).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim number As Double
            Dim slash = token.IndexOf("/"c)
            If Double.TryParse(token, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                value += number
            ElseIf slash > 0 Then
                Dim numerator, denominator As Double
                If Double.TryParse(token.Substring(0, slash), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numerator) _
                AndAlso Double.TryParse(token.Substring(slash + 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, denominator) _
                AndAlso denominator <> 0 Then
                    value += numerator / denominator
                End If
            ElseIf Char.GetNumericValue(token(token.Length - 1)) > 0 Then
                ' A vulgar fraction sign, alone or after a whole number.
                Double.TryParse(token.Substring(0, token.Length - 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number)
                value += number + Char.GetNumericValue(token(token.Length - 1))
            End If
        Next
        Return value
    End Function

    ''' <summary>
    ''' Adds the recipe's photos, the main one first, from the Photos folder. A photo whose file
    ''' cannot be read is left out.
    ''' </summary>
    Private Sub AddPhotos(ByVal blocks As BlockCollection)
        For Each photo In RecipePhoto.FindAllByRecipeID(Recipe.RecipeID)
            Try
                Dim bi As New BitmapImage()
                bi.BeginInit()
                ' Read at once, so the file stays free to be deleted when the photo is.
                bi.CacheOption = BitmapCacheOption.OnLoad
                bi.UriSource = New Uri(My.Application.PhotosPath & photo.Filename)
                bi.EndInit()
                Dim img As New Image()
                img.Source = bi
                img.Stretch = Stretch.Uniform
                img.StretchDirection = StretchDirection.DownOnly
                img.MaxHeight = PhotoMaxHeight
                img.HorizontalAlignment = HorizontalAlignment.Left
                blocks.Add(New BlockUIContainer(img) With {.Margin = New Thickness(0, _style.SectionSpacing, 0, 0)})
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adds every item of recipe information that the recipe has: cookbook, source, author,
    ''' website, servings, yield, the four times in the "DisplayTimeFormat" setting's format, the
    ''' categories under each top-level category (sorted, as GetCategoryString lists them) and the
    ''' user categories. Items are CategorySpacing apart.
    ''' </summary>
    Private Sub AddInformation(ByVal blocks As BlockCollection)
        With Recipe
            AddInformationItem(blocks, "Cookbook", .Cookbook)
            AddInformationItem(blocks, "Source", .Source)
            AddInformationItem(blocks, "Author", .Author)
            AddInformationItem(blocks, "Website", .Website, .WebAddress)
            If .Servings.HasValue Then AddInformationItem(blocks, "Servings", .Servings.Value.ToString())
            AddInformationItem(blocks, "Yield", .Yield)

            Dim format = CType([Enum].Parse(GetType(Time.TimeFormat), UserSetting.UserSettings("DisplayTimeFormat").TextValue), Time.TimeFormat)
            If .PreparationTime.HasValue Then AddInformationItem(blocks, "Preparation Time", Time.FormatTime(.PreparationTime.Value, format))
            If .CookingTime.HasValue Then AddInformationItem(blocks, "Cooking Time", Time.FormatTime(.CookingTime.Value, format))
            If .InactiveTime.HasValue Then AddInformationItem(blocks, "Inactive Time", Time.FormatTime(.InactiveTime.Value, format))
            If .TotalTime.HasValue Then AddInformationItem(blocks, "Total Time", Time.FormatTime(.TotalTime.Value, format))

            Dim categoryIDs = Library.Recipe.RecipeCategories.Item(.RecipeID)
            For Each rootID In Lexicon.Category.Children.Item(0)
                Dim names As New SortedSet(Of String)
                For Each categoryID In categoryIDs
                    If Lexicon.Category.Descendants.Item(rootID).Contains(categoryID) Then
                        names.Add(Lexicon.Category.Categories.Item(categoryID).Name)
                    End If
                Next
                AddInformationItem(blocks, StrConv(Lexicon.Category.Categories.Item(rootID).Name, VbStrConv.ProperCase), String.Join(", ", names))
            Next

            Dim tagNames As New SortedSet(Of String)
            For Each tagID In Library.Recipe.RecipeTags.Item(.RecipeID)
                tagNames.Add(Library.Tag.Tags.Item(tagID).Name)
            Next
            AddInformationItem(blocks, "User Categories", String.Join(", ", tagNames))
        End With
    End Sub

    ''' <summary>
    ''' Adds a heading in the information heading colour and the values under it, one paragraph
    ''' each; nothing when every value is empty.
    ''' </summary>
    Private Sub AddInformationItem(ByVal blocks As BlockCollection, ByVal heading As String, ParamArray values As String())
        Dim shown = values.Where(Function(v) Not String.IsNullOrEmpty(v)).ToList()
        If shown.Count = 0 Then Return

        Dim headingParagraph As New Paragraph(New Run(heading))
        headingParagraph.FontFamily = _style.HeadingFontFamily
        headingParagraph.FontWeight = FontWeights.Bold
        headingParagraph.Foreground = _colorScheme.InformationHeadingColor.GetBrush
        headingParagraph.Margin = New Thickness(0, _style.CategorySpacing, 0, 0)
        blocks.Add(headingParagraph)
        For Each value In shown
            blocks.Add(New Paragraph(New Run(value)) With {.Margin = New Thickness(0)})
        Next
    End Sub

#End Region

End Class
