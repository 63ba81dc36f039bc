Namespace Library.Import

    ''' <summary>
    ''' Reads Meal-Master (*.mmf) files. A recipe starts at a line of "MMMMM" or "-----" that names
    ''' Meal-Master and ends at a line holding only "MMMMM" or "-----"; a file holds any number of
    ''' recipes. Inside, the header lines (Title:, Categories:, Yield: or Servings:) come first,
    ''' then the fixed-column ingredient lines, then the directions.
    ''' </summary>
    Public Class MmfImporter

        ''' <summary>
        ''' The lines of each recipe, without its start and end lines.
        ''' </summary>
        Private _recipes As New List(Of List(Of String))

        ''' <summary>
        ''' The quantity column of an ingredient line: digits, fractions, decimals and ranges.
        ''' </summary>
        Private Shared ReadOnly QuantityPattern As New Regex("^[0-9./ -]*$")

        ''' <summary>
        ''' The unit code column of an ingredient line ("c", "tb", "T", "pn", or blank).
        ''' </summary>
        Private Shared ReadOnly UnitPattern As New Regex("^[A-Za-z ]*$")

        ''' <summary>
        ''' Counts the recipes of a file the same way LoadFromFile splits them.
        ''' </summary>
        Public Shared Function GetRecipeCount(ByVal filename As String) As Integer
            Dim importer As New MmfImporter()
            importer.LoadFromFile(filename)
            Return importer.RecipeCount
        End Function

        Public ReadOnly Property RecipeCount As Integer
            Get
                Return _recipes.Count
            End Get
        End Property

        ''' <summary>
        ''' Reads the file and splits it into recipes. Text outside the recipes is skipped, and a
        ''' recipe whose end line is missing runs to the next start line or the end of the file.
        ''' </summary>
        Public Sub LoadFromFile(ByVal filename As String)
            _recipes.Clear()
            Dim current As List(Of String) = Nothing
            For Each line In File.ReadAllLines(filename, Encoding.GetEncoding("iso-8859-1"))
                Dim trimmed = line.Trim()
                If (trimmed.StartsWith("MMMMM") OrElse trimmed.StartsWith("-----")) AndAlso trimmed.ToLower().Contains("meal-master") Then
                    current = New List(Of String)
                    _recipes.Add(current)
                ElseIf trimmed = "MMMMM" OrElse trimmed = "-----" Then
                    current = Nothing
                ElseIf current IsNot Nothing Then
                    current.Add(line.TrimEnd())
                End If
            Next
        End Sub

        ''' <summary>
        ''' Makes a new, not inserted recipe from recipe recipeIndex (0-based), with the lexicon
        ''' categories its category names match and its other category names as tag names.
        ''' </summary>
        Public Sub ParseRecipe(ByVal recipeIndex As Integer, ByRef recipe As Recipe, ByRef categoryIDs As HashSet(Of Integer), ByRef tagNames As IEnumerable(Of String))
            Dim lines = _recipes(recipeIndex)
            recipe = New Recipe()
            recipe.Name = ""
            Dim categoryNames As New List(Of String)
            Dim i = 0

            ' Header lines, up to the first line that is neither blank nor a header line. A line
            ' right below Categories: without a label continues the category list.
            Dim lastLabel = ""
            While i < lines.Count
                Dim line = lines(i).Trim()
                Dim colon = line.IndexOf(":"c)
                Dim label = If(colon > 0, line.Substring(0, colon).ToLower(), "")
                Dim value = If(colon > 0, line.Substring(colon + 1).Trim(), "")
                If label = "title" Then
                    recipe.Name = value
                ElseIf label = "categories" Then
                    categoryNames.AddRange(value.Split(","c))
                ElseIf label = "yield" OrElse label = "servings" Then
                    SetYield(recipe, value, label = "servings")
                ElseIf line.Length > 0 AndAlso lastLabel = "categories" Then
                    categoryNames.AddRange(line.Split(","c))
                    label = "categories"
                ElseIf line.Length > 0 Then
                    Exit While
                End If
                lastLabel = label
                i += 1
            End While

            ' Ingredient lines, with blank lines and section header lines between them, up to
            ' the first line of another kind. A two-column block lists its left column first.
            Dim ingredients As New List(Of String)
            Dim leftColumn As New List(Of String)
            Dim rightColumn As New List(Of String)
            While i < lines.Count
                Dim line = lines(i)
                Dim trimmed = line.Trim()
                If trimmed.Length = 0 OrElse trimmed.StartsWith("MMMMM") OrElse trimmed.StartsWith("-----") Then
                    ingredients.AddRange(leftColumn)
                    ingredients.AddRange(rightColumn)
                    leftColumn.Clear()
                    rightColumn.Clear()
                    If trimmed.StartsWith("MMMMM") Then
                        trimmed = trimmed.Substring(5)
                    End If
                    trimmed = trimmed.Trim("-"c).Trim()
                    If trimmed.Length > 0 Then
                        ingredients.Add(trimmed)
                    End If
                ElseIf IsIngredientLine(line) Then
                    If line.Length > 41 AndAlso line.Substring(39, 2) = "  " AndAlso IsIngredientLine(line.Substring(41)) Then
                        AddIngredient(leftColumn, line.Substring(0, 39))
                        AddIngredient(rightColumn, line.Substring(41))
                    Else
                        AddIngredient(leftColumn, line)
                    End If
                Else
                    Exit While
                End If
                i += 1
            End While
            ingredients.AddRange(leftColumn)
            ingredients.AddRange(rightColumn)
            recipe.Ingredients = String.Join(vbCrLf, ingredients)

            ' Directions to the end: lines wrapped by the format are joined into paragraphs, which
            ' blank lines separate.
            Dim paragraphs As New List(Of String)
            Dim paragraph = ""
            While i < lines.Count
                Dim line = lines(i).Trim()
                If line.Length > 0 Then
                    paragraph = If(paragraph.Length = 0, line, paragraph & " " & line)
                ElseIf paragraph.Length > 0 Then
                    paragraphs.Add(paragraph)
                    paragraph = ""
                End If
                i += 1
            End While
            If paragraph.Length > 0 Then
                paragraphs.Add(paragraph)
            End If
            recipe.Directions = String.Join(vbCrLf, paragraphs)

            ImportCategories.Sort(categoryNames, categoryIDs, tagNames)
        End Sub

        ''' <summary>
        ''' "Servings: 4" and "Yield: 4 servings" give Servings 4; any other yield ("1 loaf",
        ''' "4-6") is kept as Yield text.
        ''' </summary>
        Private Shared Sub SetYield(ByVal recipe As Recipe, ByVal value As String, ByVal isServings As Boolean)
            Dim number = value
            If value.ToLower().EndsWith(" servings") Then
                number = value.Substring(0, value.Length - 9).Trim()
                isServings = True
            ElseIf value.ToLower().EndsWith(" serving") Then
                number = value.Substring(0, value.Length - 8).Trim()
                isServings = True
            End If
            Dim servings As Integer
            If isServings AndAlso Integer.TryParse(number, servings) Then
                recipe.Servings = servings
            ElseIf value.Length > 0 Then
                recipe.Yield = value
            End If
        End Sub

        ''' <summary>
        ''' True for a line in the fixed columns of an ingredient: quantity in columns 1-7, a
        ''' space, the unit code in columns 9-10, a space, then the text.
        ''' </summary>
        Private Shared Function IsIngredientLine(ByVal line As String) As Boolean
            Dim padded = line.PadRight(11)
            Return padded(7) = " "c AndAlso padded(10) = " "c AndAlso QuantityPattern.IsMatch(padded.Substring(0, 7)) AndAlso UnitPattern.IsMatch(padded.Substring(8, 2))
        End Function

        ''' <summary>
        ''' Adds one ingredient line as "quantity unit text". A text starting with "-" and no
        ''' quantity or unit continues the ingredient above it in the same column.
        ''' </summary>
        Private Shared Sub AddIngredient(ByVal column As List(Of String), ByVal line As String)
            Dim padded = line.PadRight(11)
            Dim quantity = padded.Substring(0, 7).Trim()
            Dim unit = padded.Substring(8, 2).Trim()
            Dim text = padded.Substring(11).Trim()
            If quantity.Length = 0 AndAlso unit.Length = 0 AndAlso text.StartsWith("-") AndAlso column.Count > 0 Then
                column(column.Count - 1) &= " " & text.Substring(1).Trim()
            ElseIf quantity.Length + unit.Length + text.Length > 0 Then
                column.Add(String.Join(" ", New String() {quantity, unit, text}.Where(Function(s) s.Length > 0)))
            End If
        End Sub

    End Class

End Namespace
