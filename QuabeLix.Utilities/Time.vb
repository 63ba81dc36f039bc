''' <summary>
''' Time texts: whole minutes printed in one of three forms and read back from those forms or from
''' free text such as "1 1/2 hours".
''' </summary>
Public NotInheritable Class Time

    ''' <summary>
    ''' The three printed forms, named as the DisplayTimeFormat and EditTimeFormat user settings
    ''' name them.
    ''' </summary>
    Public Enum TimeFormat
        ''' <summary>"1 Day, 2 Hrs, 31 Minutes"</summary>
        DaysHoursMinutes
        ''' <summary>"1d2hr31min"</summary>
        DHrMin
        ''' <summary>"26:31" (hours are not split into days)</summary>
        Colon
    End Enum

    Private Shared ReadOnly ColonPattern As New Regex("^(\d+):([0-5]?\d)$")
    ''' <summary>
    ''' A number ("1 1/2", "3/4", "1.5", "90") with an optional unit word after it.
    ''' </summary>
    Private Shared ReadOnly TermPattern As New Regex("(?<number>\d+\s+\d+/\d+|\d+/\d+|\d*\.\d+|\d+)\s*(?<unit>[a-z]+)?\.?", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' What may stand between the terms of a time text.
    ''' </summary>
    Private Shared ReadOnly SeparatorPattern As New Regex("^(\s|,|&|\+|and)*$", RegexOptions.IgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prints minutes in the given form. Zero parts are left out, except that zero minutes print
    ''' as "0 Minutes", "0min" or "0:00".
    ''' </summary>
    Public Shared Function FormatTime(minutes As Integer, format As TimeFormat) As String
        Dim days = minutes \ 1440
        Dim hours = (minutes Mod 1440) \ 60
        Dim mins = minutes Mod 60
        Select Case format
            Case TimeFormat.Colon
                Return (minutes \ 60).ToString() & ":" & mins.ToString("00")
            Case TimeFormat.DHrMin
                Dim text = ""
                If days > 0 Then text &= days & "d"
                If hours > 0 Then text &= hours & "hr"
                If mins > 0 OrElse text = "" Then text &= mins & "min"
                Return text
            Case Else
                Dim parts As New List(Of String)
                If days > 0 Then parts.Add(days & If(days = 1, " Day", " Days"))
                If hours > 0 Then parts.Add(hours & If(hours = 1, " Hr", " Hrs"))
                If mins > 0 OrElse parts.Count = 0 Then parts.Add(mins & If(mins = 1, " Minute", " Minutes"))
                Return String.Join(", ", parts)
        End Select
    End Function

    ''' <summary>
    ''' Reads a time text into whole minutes: the three forms FormatTime prints, plain numbers
    ''' (minutes) and numbers with day, hour and minute words or abbreviations ("1 hour 30 minutes",
    ''' "1 1/2 hours", "45 min"). Returns False for empty text or text that is not read whole.
    ''' </summary>
    Public Shared Function TryParseTime(text As String, ByRef minutes As Integer) As Boolean
        If text Is Nothing Then Return False
        text = text.Trim().Replace("½", " 1/2").Replace("¼", " 1/4").Replace("¾", " 3/4")

        Dim colon = ColonPattern.Match(text)
        If colon.Success Then
            minutes = CInt(colon.Groups(1).Value) * 60 + CInt(colon.Groups(2).Value)
            Return True
        End If

        Dim total As Double = 0
        Dim position = 0
        Dim found = False
        For Each term As Match In TermPattern.Matches(text)
            If Not SeparatorPattern.IsMatch(text.Substring(position, term.Index - position)) Then Return False
            Dim factor = UnitMinutes(term.Groups("unit").Value.ToLowerInvariant())
            If factor = 0 Then Return False
            total += ParseNumber(term.Groups("number").Value) * factor
            position = term.Index + term.Length
            found = True
        Next
        If Not found OrElse Not SeparatorPattern.IsMatch(text.Substring(position)) Then Return False
        If Not total <= Integer.MaxValue Then Return False

        minutes = CInt(Math.Round(total))
        Return True
    End Function

    ''' <summary>
    ''' Minutes in one of the unit, 0 when the word is no time unit. No word means minutes.
    ''' </summary>
    Private Shared Function UnitMinutes(unit As String) As Integer
        Select Case unit
            Case "", "m", "min", "mins", "minute", "minutes"
                Return 1
            Case "h", "hr", "hrs", "hour", "hours"
                Return 60
            Case "d", "dy", "day", "days"
                Return 1440
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Value of "1 1/2", "3/4", "1.5" or "90".
    ''' </summary>
    Private Shared Function ParseNumber(number As String) As Double
        Dim whole As Double = 0
        Dim parts = number.Split(DirectCast(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 2 Then
            whole = Double.Parse(parts(0), CultureInfo.InvariantCulture)
            number = parts(1)
        End If
        Dim slash = number.IndexOf("/"c)
        If slash >= 0 Then
            Return whole + Double.Parse(number.Substring(0, slash), CultureInfo.InvariantCulture) /
                Double.Parse(number.Substring(slash + 1), CultureInfo.InvariantCulture)
        End If
        Return whole + Double.Parse(number, CultureInfo.InvariantCulture)
    End Function

End Class
