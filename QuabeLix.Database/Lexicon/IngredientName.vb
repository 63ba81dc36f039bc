Namespace Lexicon

    ''' <summary>
    ''' The lexicon's ingredient names, held in memory for the ingredient parser.
    ''' </summary>
    Public NotInheritable Class IngredientName

        Private Shared _names As New Dictionary(Of String, String)
        Private Shared _plurals As New Dictionary(Of String, String)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every form of every ingredient name, singular and plural, to the lexicon name.
        ''' </summary>
        Public Shared ReadOnly Property Names As Dictionary(Of String, String)
            Get
                Return _names
            End Get
        End Property

        ''' <summary>
        ''' Lexicon name to its plural form, for the names that have one.
        ''' </summary>
        Public Shared ReadOnly Property Plurals As Dictionary(Of String, String)
            Get
                Return _plurals
            End Get
        End Property

        ''' <summary>
        ''' Clears the collections and loads them from the IngredientName table.
        ''' </summary>
        Public Shared Sub LoadAll()
            _names.Clear()
            _plurals.Clear()
            Using cmd = Common.LexiconDatabase.GetSqliteCommand("SELECT Name, PluralName FROM IngredientName")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim name = rdr.GetString(0)
                        _names(name) = name
                        If Not rdr.IsDBNull(1) Then
                            _plurals(name) = rdr.GetString(1)
                            _names(rdr.GetString(1)) = name
                        End If
                    End While
                End Using
            End Using
        End Sub

    End Class

End Namespace
