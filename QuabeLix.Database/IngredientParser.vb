Imports QuabeLix.Database.Lexicon

''' <summary>
''' Parses ingredient lines with Quantity's units and the lexicon's ingredient names and word
''' positions. Create it after IngredientName.LoadAll and WordPosition.LoadAll.
''' </summary>
Public Class IngredientParser
    Implements IIngredientParser

    ''' <summary>
    ''' One number: mixed "1 1/2", fraction "1/2", unicode fraction "1½", decimal, whole.
    ''' </summary>
    Private Const NumberPattern As String = "(?:\d+\s+\d+/\d+|\d+/\d+|\d*\s*[½⅓⅔¼¾⅛⅜⅝⅞]|\d*\.\d+|\d+)"

    Private Shared ReadOnly QuantityRegex As New Regex("^\s*(" & NumberPattern & "(?:\s*(?:-|–|to\s)\s*" & NumberPattern & ")?)(?![\d/.])")

    ''' <summary>
    ''' One or two words after the quantity that may name a unit ("cup", "fl. oz.").
    ''' </summary>
    Private Shared ReadOnly UnitRegex As New Regex("^\s*(\p{L}+\.?)(?:(?:\s+|(?<=\.))(\p{L}+\.?))?")

    ''' <summary>
    ''' What ends the words around an ingredient name: punctuation and joining words.
    ''' </summary>
    Private Shared ReadOnly BoundaryRegex As New Regex("[,;()]|\b(?:and|or|plus)\b", RegexOptions.IgnoreCase Or RegexOptions.RightToLeft)

    Private Shared ReadOnly JoiningWordRegex As New Regex("^(?:and|or|plus)\b")

    Private _nameRegex As Regex

    Public Sub New()
        _nameRegex = BuildNameRegex(IngredientName.Names.Keys)
    End Sub

    Public Function ParseLine(ByVal line As String) As ParsedIngredient Implements IIngredientParser.ParseLine
        Dim result = New ParsedIngredient()
        Dim rest = line
        Dim q = QuantityRegex.Match(rest)
        If q.Success Then
            result.QuantityText = q.Groups(1).Value
            rest = rest.Substring(q.Length)
            ' A unit is only looked for after a quantity; two words first, for "fl oz".
            Dim u = UnitRegex.Match(rest)
            If u.Success Then
                Dim unitEnd = 0
                If u.Groups(2).Success Then
                    result.Unit = Quantity.FindUnit(rest.Substring(u.Groups(1).Index, u.Length - u.Groups(1).Index))
                    unitEnd = u.Length
                End If
                If result.Unit = 0 Then
                    result.Unit = Quantity.FindUnit(u.Groups(1).Value)
                    unitEnd = u.Groups(1).Index + u.Groups(1).Length
                End If
                If result.Unit <> 0 Then
                    result.UnitText = rest.Substring(u.Groups(1).Index, unitEnd - u.Groups(1).Index)
                    rest = rest.Substring(unitEnd)
                End If
            End If
        End If
        result.Text = rest.Trim()
        result.IngredientName = FindIngredientName(result.Text)
        Return result
    End Function

    ''' <summary>
    ''' Of the lexicon names in the text, the one that stands where an ingredient name stands:
    ''' followed by the end, punctuation, a joining word or an After word, and preceded only by
    ''' Before words. The following side counts more; on a tie the earlier name wins.
    ''' </summary>
    Private Function FindIngredientName(ByVal text As String) As String
        Dim bestName = ""
        Dim bestScore = -1
        For Each m As Match In _nameRegex.Matches(text)
            Dim score = If(IsFollowedRightly(text.Substring(m.Index + m.Length)), 2, 0) +
                If(IsPrecededRightly(text.Substring(0, m.Index)), 1, 0)
            If score > bestScore Then
                bestScore = score
                bestName = IngredientName.Names(Regex.Replace(m.Value.ToLower(), "\s+", " "))
            End If
        Next
        Return bestName
    End Function

    Private Shared Function IsPrecededRightly(ByVal prefix As String) As Boolean
        Dim b = BoundaryRegex.Match(prefix)
        Dim segment = If(b.Success, prefix.Substring(b.Index + b.Length), prefix).ToLower()
        Return Regex.Split(segment, "[^\p{L}\p{N}'-]+").All(Function(w) w = "" OrElse WordPosition.Before.Contains(w))
    End Function

    Private Shared Function IsFollowedRightly(ByVal suffix As String) As Boolean
        Dim rest = suffix.TrimStart().ToLower()
        If rest = "" OrElse Not Char.IsLetterOrDigit(rest(0)) OrElse JoiningWordRegex.IsMatch(rest) Then
            Return True
        End If
        Return WordPosition.After.Any(Function(a) rest.StartsWith(a) AndAlso (rest.Length = a.Length OrElse Not Char.IsLetterOrDigit(rest(a.Length))))
    End Function

    Public Function FindFirstOccurrences(ByVal text As String, ByVal ingredientNames As IEnumerable(Of String)) As List(Of Pair(Of Integer, Integer)) Implements IIngredientParser.FindFirstOccurrences
        ' Each ingredient counts once, in whichever form it was given.
        Dim formsByName = New Dictionary(Of String, List(Of String))
        For Each n In ingredientNames
            Dim name = n.ToLower()
            If name = "" Then
                Continue For
            End If
            If IngredientName.Names.ContainsKey(name) Then
                name = IngredientName.Names(name)
            End If
            If Not formsByName.ContainsKey(name) Then
                Dim forms = New List(Of String) From {name}
                If IngredientName.Plurals.ContainsKey(name) Then
                    forms.Add(IngredientName.Plurals(name))
                End If
                formsByName.Add(name, forms)
            End If
        Next

        ' Longer names go first, so that "chicken broth" takes its place before "chicken"
        ' looks for one of its own.
        Dim result = New List(Of Pair(Of Integer, Integer))
        For Each forms In formsByName.Values.OrderByDescending(Function(f) f(0).Length)
            Dim m = BuildNameRegex(forms).Match(text)
            While m.Success AndAlso result.Any(Function(p) m.Index < p.First + p.Second AndAlso p.First < m.Index + m.Length)
                m = m.NextMatch()
            End While
            If m.Success Then
                result.Add(New Pair(Of Integer, Integer)(m.Index, m.Length))
            End If
        Next
        result.Sort(Function(a, b) a.First.CompareTo(b.First))
        Return result
    End Function

    ''' <summary>
    ''' A case-insensitive, word-bounded match of any of the names, the longest first, with any
    ''' white space between the words of a name.
    ''' </summary>
    Private Shared Function BuildNameRegex(ByVal names As IEnumerable(Of String)) As Regex
        Dim alternatives = names.OrderByDescending(Function(n) n.Length).Select(Function(n) String.Join("\s+", n.Split(" "c).Select(Function(w) Regex.Escape(w))))
        Return New Regex("(?<![\p{L}\p{N}])(?:" & String.Join("|", alternatives) & ")(?![\p{L}\p{N}])", RegexOptions.IgnoreCase)
    End Function

End Class
