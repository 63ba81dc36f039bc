Namespace Lexicon

    ''' <summary>
    ''' Words and phrases that stand around an ingredient name in an ingredient line ("finely
    ''' chopped onion", "garlic, minced"), held in memory for the ingredient parser.
    ''' </summary>
    Public NotInheritable Class WordPosition

        Private Shared _before As New HashSet(Of String)
        Private Shared _after As New HashSet(Of String)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Words that stand before an ingredient name.
        ''' </summary>
        Public Shared ReadOnly Property Before As HashSet(Of String)
            Get
                Return _before
            End Get
        End Property

        ''' <summary>
        ''' Words and phrases that stand after an ingredient name.
        ''' </summary>
        Public Shared ReadOnly Property After As HashSet(Of String)
            Get
                Return _after
            End Get
        End Property

        ''' <summary>
        ''' Clears the collections and loads them from the WordPosition table.
        ''' </summary>
        Public Shared Sub LoadAll()
            _before.Clear()
            _after.Clear()
            Using cmd = Common.LexiconDatabase.GetSqliteCommand("SELECT Word, Position FROM WordPosition")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        If rdr.GetString(1) = "Before" Then
                            _before.Add(rdr.GetString(0))
                        Else
                            _after.Add(rdr.GetString(0))
                        End If
                    End While
                End Using
            End Using
        End Sub

    End Class

End Namespace
