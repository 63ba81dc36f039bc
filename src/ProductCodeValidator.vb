''' <summary>
''' A class for validating QuabeLix Cookbook product codes. 
''' </summary>
''' <remarks>
''' <para>A product code consists of twenty code characters, stored in
''' scrambled order, followed by five XOR check characters. The code
''' characters must satisfy a series of arithmetic criteria and contain
''' pairs of characters that form listed two-letter words.</para>
''' 
''' <para>The <see cref="Validate"/> method tests if a given code satisfies
''' all of these criteria.</para>
''' 
''' </remarks>
Public Class ProductCodeValidator

#Region "Data"
    ''' <summary>
    ''' An array of two-letter words, some of which must appear as pairs
    ''' of characters in a QuabeLix Cookbook product code.
    ''' </summary>
    Public Shared Scrabble() As String =
        {"AA", "AB", "AD", "AE", "AG", "AH", "AI", "AL", "AM", "AN", "AR", "AS", "AT", "AW", "AX", "AY",
         "BA", "BE", "BI", "BO", "BY", "DE", "DO", "ED", "EF", "EH", "EL", "EM", "EN", "ER", "ES", "ET",
         "EX", "FA", "FE", "GO", "HA", "HE", "HI", "HM", "HO", "ID", "IF", "IN", "IS", "IT",
         "JO", "KA", "KI", "LA", "LI", "LO", "MA", "ME", "MI", "MM", "MO", "MU", "MY", "NA", "NE", "NO", "NU",
         "OD", "OE", "OF", "OH", "OI", "OM", "ON", "OP", "OR", "OS", "OW", "OX", "OY",
         "PA", "PE", "PI", "QI", "RE", "SH", "SI", "SO",
         "TA", "TI", "TO", "UH", "UM", "UN", "UP", "US", "UT", "WE", "WO", "XI", "XU", "YA", "YE", "YO", "ZA"}

    ''' <summary>
    ''' A permutation of the integers 0 to 19.
    ''' </summary>
    Public Shared Translate() As Integer = {12, 9, 4, 2, 0, 19, 17, 14, 5, 7, 1, 15, 3, 16, 18, 6, 13, 8, 10, 11}

    ''' <summary>
    ''' Inverse permutation to <see cref="Translate"/>.
    ''' </summary>
    Public Shared Untranslate() As Integer = {4, 10, 3, 12, 2, 8, 15, 9, 17, 1, 18, 19, 0, 16, 7, 11, 13, 6, 14, 5}

    ''' <summary>
    ''' Characters appearing in a QuabeLix Cookbook product code. 
    ''' </summary>
    Public Shared Letters() As Char =
        {"Q"c, "W"c, "A"c, "S"c, "Z"c, "X"c, "2"c, "3"c, "4"c, "E"c, "R"c, "D"c,
         "F"c, "C"c, "V"c, "5"c, "6"c, "T"c, "Y"c, "U"c, "P"c, "7"c, "8"c, "9"c,
         "B"c, "M"c, "N"c, "H"c, "G"c, "J"c, "K"c, "L"c}

    ''' <summary>
    ''' Indices in the <see cref="Letters"/> array of the digit characters.
    ''' </summary>
    Public Shared Numbers() As Integer = {6, 7, 8, 15, 16, 21, 22, 23}

    ''' <summary>
    ''' A dictionary converting alphabetic characters in the product code
    ''' alphabet to their indices in the <see cref="Letters"/> array.
    ''' </summary>
    Public Shared LetterDictionary As New Dictionary(Of Char, Integer)

    ''' <summary>
    ''' Dictionary.Add throws on a repeated key, so Letters must hold 32 distinct characters; the
    ''' loop bound of 31 assumes exactly 32 entries.
    ''' </summary>
    Shared Sub New()

        For i = 0 To 31
            letterDictionary.Add(Letters(i), i)
        Next

    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Appends five XOR check codes to a product code.
    ''' </summary>
    ''' <param name="code">A list of product code indices to which five
    ''' check codes are to be appended.</param>
    Public Shared Sub AppendCheckCode(code As List(Of Integer))

        ' Expects the 20 code indices and nothing else in the list, so the five checks land at
        ' positions 20 to 24 where Validate reads them, in this order.
        Dim k = 0
        ' Indices are 0 to 31, so each XOR result is also 0 to 31 and always maps back to a
        ' character in Letters.
        For i = 0 To 19 Step 2
            k = k Xor code(i)
        Next
        code.Add(k)

        k = 0
        For i = 1 To 19 Step 2
            k = k Xor code(i)
        Next
        code.Add(k)

        k = 0
        ' Groups of step three start at 0, 1 and 2 and hold 7, 7 and 6 indices; together they
        ' cover every position once.
        For i = 0 To 19 Step 3
            k = k Xor code(i)
        Next
        code.Add(k)

        k = 0
        For i = 1 To 19 Step 3
            k = k Xor code(i)
        Next
        code.Add(k)

        k = 0
        For i = 2 To 19 Step 3
            k = k Xor code(i)
        Next
        code.Add(k)

    End Sub

    ''' <summary>
    ''' Outputs a scrambled list of code elements. 
    ''' </summary>
    ''' <param name="code">List of indices into the <see cref="Letters"/> array
    ''' representing the characters of a product code.</param>
    ''' <returns>The twenty code characters, scrambled according to the permutation
    ''' array <see cref="Translate"/>, followed by the five check codes if
    ''' <paramref name="code"/> has them.</returns>
    Public Shared Function Scramble(code As List(Of Integer)) As List(Of Integer)

        ' Scrambled position i takes code(Translate(i)); for example, position 0 holds code(12).
        ' Fewer than 20 entries throws.
        Dim result = New List(Of Integer)

        For i = 0 To 19
            result.Add(code(Translate(i)))
        Next

        ' Check codes are copied unpermuted, and only when all five are present; any other count
        ' drops everything past position 19.
        If code.Count = 25 Then
            For i = 20 To 24
                result.Add(code(i))
            Next
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns a translation from scrambled format to ascending order, 
    ''' inverse to the <see cref="Scramble"/> method. 
    ''' </summary>
    ''' <param name="code">A list of codes representing a scrambled product
    ''' code.</param>
    ''' <returns>A translation of the <paramref name="code"/> list.</returns>
    Public Shared Function Unscramble(code As List(Of Integer)) As List(Of Integer)

        Dim result = New List(Of Integer)

        ' Reverses Scramble because Translate(Untranslate(i)) = i; for example, Untranslate(12) =
        ' 0 sends scrambled position 0 back to position 12.
        For i = 0 To 19
            result.Add(code(Untranslate(i)))
        Next

        If code.Count = 25 Then
            For i = 20 To 24
                result.Add(code(i))
            Next
        End If

        Return result

    End Function

    ''' <summary>
    ''' Checks that only valid hyphens and numeric or letter codes are used.
    ''' </summary>
    ''' <param name="s">The string to be checked.</param>
    ''' <returns>True if every character in the string is either
    ''' a "-" or a valid QuabeLix Cookbook code character, and there
    ''' are exactly 25 code characters.</returns>
    Public Shared Function IsFormatValid(s As String) As Boolean

        ' Only hyphens and valid product code characters are allowed
        ' in the string.
        Dim code = New List(Of Integer)
        ' Hyphens may appear anywhere and in any number. An empty or hyphen-only string has no
        ' code characters and returns False.
        For i = 0 To s.Length - 1
            If Not s(i) = "-" Then
                ' Matching is case-sensitive, and Letters holds only upper-case letters and the
                ' digits 2 to 9.
                If Not (Letters.Contains(s(i))) Then
                    Return False
                Else
                    code.Add(Array.IndexOf(Letters, s(i)))
                End If
            End If
        Next
        ' Only the format is checked here; Validate applies the arithmetic and word tests.
        If Not code.Count = 25 Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Converts a string to a list of product code indices. 
    ''' </summary>
    ''' <param name="s">A code string, possibly containing hyphens</param>
    ''' <returns>A list of the indices of the characters of the string
    ''' in the <see cref="Letters"/> array.</returns>
    ''' <remarks>No test is made that <paramref name="s"/> consists only 
    ''' of the hyphen character `-` and valid QuabeLix Cookbook product code 
    ''' characters. Use the <see cref="IsFormatValid"/> predicate to ensure 
    ''' validity of <paramref name="s"/>.
    ''' </remarks>
    Public Shared Function ToProductCode(s As String) As List(Of Integer)

        Dim code = New List(Of Integer)
        For i = 0 To s.Length - 1
            ' Array.IndexOf gives -1 for a character outside Letters, so unchecked input can yield
            ' indices Validate cannot use.
            If Not s(i) = "-" Then code.Add(Array.IndexOf(letters, s(i)))
        Next

        Return code

    End Function

    ''' <summary>
    ''' Removes hyphens from a product code string
    ''' </summary>
    ''' <param name="s">A product code string, possibly containing hyphens</param>
    ''' <returns>A copy of the product code string, free of hyphens, in the same order.</returns>
    Public Shared Function ToCanonicalString(s As String) As String

        Dim sb = New System.Text.StringBuilder
        For i = 0 To s.Length - 1
            If Not s(i) = "-" Then sb.Append(s(i))
        Next

        Return sb.ToString

    End Function

    ''' <param name="s">A string giving a QuabeLix Cookbook product code.</param>
    ''' <returns>True if <paramref name="s"/> is a valid QuabeLix Cookbook 
    ''' product code.</returns>
    ''' <remarks>Hyphens "-" are permitted in <paramref name="s"/>, but not
    ''' required.</remarks>
    Public Shared Function Validate(s As String) As Boolean

        ' Only hyphens and valid product code characters are allowed
        ' in the string.
        Dim scrambledCode = New List(Of Integer)
        For i = 0 To s.Length - 1
            If Not s(i) = "-" Then
                If Not (Letters.Contains(s(i))) Then
                    Return False
                Else
                    scrambledCode.Add(Array.IndexOf(Letters, s(i)))
                End If
            End If
        Next

        If Not scrambledCode.Count = 25 Then
            Return False
        End If

        ' Validate(List) reads indices 0 to 24, each of which must be 0 to 31. The check codes are
        ' computed on the unscrambled order, so they must be tested after Unscramble.
        Return Validate(Unscramble(scrambledCode))

    End Function

    ''' <summary>
    ''' Validates <paramref name="code"/> by checking a series of criteria.
    ''' </summary>
    ''' <param name="code">A sequence of indices referring to the <see cref="Letters"/>
    ''' array.</param>
    ''' <returns>True if <paramref name="code"/> satisfies all of the criteria</returns>
    Friend Shared Function Validate(code As List(Of Integer)) As Boolean

        ' First check:  The first two digits of the code must add to 32.
        If code(0) + code(1) <> 32 Then Return False

        ' Second check:  The parity of the first digit decides which of the third and
        ' fourth digits is a multiple of 8 and which is an odd multiple of 4.
        If code(0) Mod 2 = 0 Then
            ' For an even first index, the third index is 0, 8, 16 or 24 and the fourth is 4, 12,
            ' 20 or 28.
            If code(2) Mod 8 > 0 Then Return False
            If code(3) Mod 4 > 0 Then Return False
            If code(3) Mod 8 = 0 Then Return False
        Else
            ' For an odd first index, the two sets swap: the third index is 4, 12, 20 or 28 and
            ' the fourth is 0, 8, 16 or 24.
            If code(2) Mod 4 > 0 Then Return False
            If code(2) Mod 8 = 0 Then Return False
            If code(3) Mod 8 > 0 Then Return False
        End If

        ' Third check:  The fifth digit is even.
        If code(4) Mod 2 = 1 Then Return False

        ' Fourth check:  The twelfth and thirteenth digits differ by one and
        ' the thirteenth and fourteenth digits differ by five.
        If Math.Abs(code(11) - code(12)) <> 1 Then Return False
        ' For example, a thirteenth index of 10 needs a twelfth of 9 or 11 and a fourteenth of 5
        ' or 15.
        If Math.Abs(code(12) - code(13)) <> 5 Then Return False

        ' Fifth check:  The fifteenth digit is odd.
        If code(14) Mod 2 = 0 Then Return False

        ' Sixth check:  The eighth digit matches the sixteenth and the tenth digit
        ' matches the seventeenth.
        If code(7) <> code(15) Then Return False
        ' Positions 7 and 9 also start the words in the twelfth and thirteenth checks, so a key
        ' must meet both rules at once.
        If code(9) <> code(16) Then Return False

        ' Seventh check:  The eighteenth digit divided by three has remainder one.
        If code(17) Mod 3 <> 1 Then Return False

        ' Eighth check:  The ninteenth digit is fifteen or less.
        If code(18) > 15 Then Return False

        ' Ninth check:  The twentieth digit is at least four and at most ten.
        If code(19) < 4 Then Return False
        ' Both limits are inclusive, allowing 4 to 10.
        If code(19) > 10 Then Return False

        ' Tenth check:  The first twenty codes contain at least one 1, 21, 29, and 10.
        ' They also contain between three and seven numeric digits.
        Dim inRange As Boolean = False
        ' Values 1, 21, 29 and 10 are the characters W, 7, J and R. Index 21 is a digit, so it
        ' also counts toward the digit total.
        For i = 0 To 19
            If code(i) = 1 Then
                inRange = True
                Exit For
            End If
        Next
        If Not inRange Then Return False

        inRange = False
        For i = 0 To 19
            If code(i) = 21 Then
                inRange = True
                Exit For
            End If
        Next
        If Not inRange Then Return False

        inRange = False
        For i = 0 To 19
            If code(i) = 29 Then
                inRange = True
                Exit For
            End If
        Next
        If Not inRange Then Return False

        inRange = False
        For i = 0 To 19
            If code(i) = 10 Then
                inRange = True
                Exit For
            End If
        Next
        If Not inRange Then Return False

        ' Numbers lists the eight digit positions in Letters, and the count covers only the twenty
        ' code characters.
        Dim count = 0
        For i = 0 To 19
            If Numbers.Contains(code(i)) Then
                count += 1
            End If
        Next
        If count < 3 Then Return False
        If count > 7 Then Return False

        ' Eleventh check: The sixth and seventh characters form one of the words
        ' at every second position of the Scrabble array.
        inRange = False
        ' Scrabble has 102 entries, so step 2 tests 51 words, step 3 tests 34 and step 5 tests 21.
        ' Adding, removing or reordering any entry changes which words qualify and can reject keys
        ' already issued. The same holds for Letters and Translate.
        For i = 0 To Scrabble.Count - 1 Step 2
            If Scrabble(i)(0) = Letters(code(5)) AndAlso Scrabble(i)(1) = Letters(code(6)) Then
                inRange = True
                Exit For
            End If
        Next

        If Not inRange Then Return False

        ' Twelfth check: The eighth and ninth characters form one of the words
        ' at every third position of the Scrabble array.
        inRange = False
        For i = 0 To Scrabble.Count - 1 Step 3
            If Scrabble(i)(0) = Letters(code(7)) AndAlso Scrabble(i)(1) = Letters(code(8)) Then
                inRange = True
                Exit For
            End If
        Next

        If Not inRange Then Return False

        ' Thirteenth check: The tenth and eleventh characters form one of the words
        ' at every fifth position of the Scrabble array.
        inRange = False
        For i = 0 To Scrabble.Count - 1 Step 5
            If Scrabble(i)(0) = Letters(code(9)) AndAlso Scrabble(i)(1) = Letters(code(10)) Then
                inRange = True
                Exit For
            End If
        Next

        If Not inRange Then Return False


        ' Fourteenth checks -- five XOR check codes
        Dim k As Integer
        ' Each check code XORed with its group gives 0 only when it matches AppendCheckCode, so
        ' the groups here must keep the same order and steps.
        k = code(20)
        For i = 0 To 19 Step 2
            k = k Xor code(i)
        Next
        If Not (k = 0) Then Return False

        k = code(21)
        For i = 1 To 19 Step 2
            k = k Xor code(i)
        Next
        If Not (k = 0) Then Return False

        k = code(22)
        For i = 0 To 19 Step 3
            k = k Xor code(i)
        Next
        If Not (k = 0) Then Return False

        k = code(23)
        For i = 1 To 19 Step 3
            k = k Xor code(i)
        Next
        If Not (k = 0) Then Return False

        k = code(24)
        For i = 2 To 19 Step 3
            k = k Xor code(i)
        Next
        If Not (k = 0) Then Return False


        Return True

    End Function

#End Region

End Class
