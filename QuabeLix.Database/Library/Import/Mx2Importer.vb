Namespace Library.Import

    ''' <summary>
    ''' Reads MasterCook 5 and later XML files (*.mx2): an mx2 document whose RcpE elements are the
    ''' recipes. A damaged document raises an XmlException.
    ''' </summary>
    Public Class Mx2Importer

        Private _recipes As New List(Of XElement)

        Private Shared ReadOnly DeclarationPattern As New Regex("^\s*<\?xml.*?\?>")

        ''' <summary>
        ''' Counts the recipes of a file the same way LoadFromFile reads them.
        ''' </summary>
        Public Shared Function GetRecipeCount(ByVal filename As String) As Integer
            Dim importer As New Mx2Importer()
            importer.LoadFromFile(filename)
            Return importer.RecipeCount
        End Function

        Public ReadOnly Property RecipeCount As Integer
            Get
                Return _recipes.Count
            End Get
        End Property

        ''' <summary>
        ''' Reads the document and keeps its RcpE elements. MasterCook writes "standalone" before
        ''' "encoding" in the XML declaration, which the XML reader refuses, so the declaration is
        ''' read here for the encoding (ISO-8859-1 unless it names UTF-8) and left out; the DTD it
        ''' names is not read.
        ''' </summary>
        Public Sub LoadFromFile(ByVal filename As String)
            Dim text = File.ReadAllText(filename, Encoding.GetEncoding("iso-8859-1"))
            If DeclarationPattern.Match(text).Value.ToLower().Contains("utf-8") Then
                text = File.ReadAllText(filename, Encoding.UTF8)
            End If
            text = text.Substring(DeclarationPattern.Match(text).Length)
            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore}
            Using reader = XmlReader.Create(New StringReader(text), settings)
                _recipes = XDocument.Load(reader).Root.Elements("RcpE").ToList()
            End Using
        End Sub

        ''' <summary>
        ''' Makes a new, not inserted recipe from recipe recipeIndex (0-based), with the lexicon
        ''' categories its category names (CatT and Natn) match and its other category names as
        ''' tag names.
        ''' </summary>
        Public Sub ParseRecipe(ByVal recipeIndex As Integer, ByRef recipe As Recipe, ByRef categoryIDs As HashSet(Of Integer), ByRef tagNames As IEnumerable(Of String))
            Dim element = _recipes(recipeIndex)
            recipe = New Recipe()
            recipe.Name = GetAttribute(element, "name")
            recipe.Author = GetAttribute(element, "author")

            Dim servings As Integer
            If Integer.TryParse(GetAttribute(element.Element("Serv"), "qty"), servings) AndAlso servings > 0 Then
                recipe.Servings = servings
            End If
            Dim yieldElement = element.Element("Yield")
            recipe.Yield = (GetAttribute(yieldElement, "qty") & " " & GetAttribute(yieldElement, "unit")).Trim()
            recipe.PreparationTime = GetTime(element.Element("PrpT"))
            recipe.TotalTime = GetTime(element.Element("TTim"))

            ' One line per IngR: "qty unit name, preparation". Subtitles and text lines carry
            ' only a name.
            Dim ingredients As New List(Of String)
            For Each ingredient In element.Elements("IngR")
                Dim line = String.Join(" ", New String() {GetAttribute(ingredient, "qty"), GetAttribute(ingredient, "unit"), GetAttribute(ingredient, "name")}.Where(Function(s) s.Length > 0))
                Dim preparation = GetText(ingredient.Element("IPrp"))
                If preparation.Length > 0 Then
                    line &= ", " & preparation
                End If
                ingredients.Add(line)
            Next
            recipe.Ingredients = String.Join(vbCrLf, ingredients)

            recipe.Directions = String.Join(vbCrLf, element.Elements("DirS").Elements("DirT").Select(Function(e) GetText(e)).Where(Function(s) s.Length > 0))
            recipe.Description = GetText(element.Element("Desc"))
            recipe.Source = GetText(element.Element("Srce"))

            ' The alternate source is a web address or a cookbook when its label or text says
            ' so; otherwise it joins the notes with its label.
            Dim notes As New List(Of String)
            For Each alternate In element.Elements("AltS")
                Dim label = GetAttribute(alternate, "label")
                Dim source = GetAttribute(alternate, "source")
                If label.ToLower().Contains("internet") OrElse label.ToLower().Contains("web") OrElse source.ToLower().StartsWith("http") OrElse source.ToLower().StartsWith("www.") Then
                    recipe.WebAddress = source
                ElseIf label.ToLower().Contains("cookbook") Then
                    recipe.Cookbook = source
                ElseIf source.Length > 0 Then
                    notes.Add((label & ": " & source).TrimStart(":"c, " "c))
                End If
            Next
            notes.Add(GetText(element.Element("Note")))
            notes.Add(GetText(element.Element("Wine")))
            notes.Add(GetText(element.Element("Nutr")))
            recipe.Notes = String.Join(vbCrLf & vbCrLf, notes.Where(Function(s) s.Length > 0))

            Dim categoryNames = element.Elements("CatS").Elements("CatT").Select(Function(e) e.Value).ToList()
            categoryNames.Add(GetText(element.Element("Natn")))
            ImportCategories.Sort(categoryNames, categoryIDs, tagNames)
        End Sub

        ''' <summary>
        ''' The trimmed attribute value, "" when the element or the attribute is missing.
        ''' </summary>
        Private Shared Function GetAttribute(ByVal element As XElement, ByVal name As String) As String
            If element Is Nothing OrElse element.Attribute(name) Is Nothing Then
                Return ""
            End If
            Return element.Attribute(name).Value.Trim()
        End Function

        ''' <summary>
        ''' The trimmed element text with CR LF line breaks, "" when the element is missing.
        ''' </summary>
        Private Shared Function GetText(ByVal element As XElement) As String
            If element Is Nothing Then
                Return ""
            End If
            Return element.Value.Replace(vbCr, "").Trim().Replace(vbLf, vbCrLf)
        End Function

        ''' <summary>
        ''' Minutes of an "elapsed" time ("0:30"), Nothing when it is missing, unreadable or 0.
        ''' </summary>
        Private Shared Function GetTime(ByVal element As XElement) As Integer?
            Dim minutes As Integer
            If Time.TryParseTime(GetAttribute(element, "elapsed"), minutes) AndAlso minutes > 0 Then
                Return minutes
            End If
            Return Nothing
        End Function

    End Class

End Namespace
