Namespace Lexicon

    ''' <summary>
    ''' Holds the connection to the lexicon database: categories, ingredient names and the words
    ''' that stand around ingredient names.
    ''' </summary>
    Public NotInheritable Class Common

        Private Shared _lexiconDatabase As SqliteDatabase

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property LexiconDatabase As SqliteDatabase
            Get
                Return _lexiconDatabase
            End Get
        End Property

        ''' <summary>
        ''' Opens Lexicon.db in the folder, creating it from Lexicon.sql when it is absent.
        ''' </summary>
        Public Shared Sub Initialize(ByVal applicationDataFolderPath As String)
            _lexiconDatabase = New SqliteDatabase(Path.Combine(applicationDataFolderPath, "Lexicon.db"), "Lexicon.sql")
        End Sub

        Public Shared Sub Close()
            _lexiconDatabase.Close()
        End Sub

    End Class

End Namespace
