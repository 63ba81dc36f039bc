Namespace Library

    ''' <summary>
    ''' The recipe library database (Library.db) and its folder.
    ''' </summary>
    Public NotInheritable Class Common

        Private Shared _libraryDatabase As SqliteDatabase
        Private Shared _libraryFolderPath As String

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property LibraryDatabase As SqliteDatabase
            Get
                Return _libraryDatabase
            End Get
        End Property

        ''' <summary>
        ''' The folder given to Initialize; thumbnails are kept in its Thumbnails folder.
        ''' </summary>
        Friend Shared ReadOnly Property LibraryFolderPath As String
            Get
                Return _libraryFolderPath
            End Get
        End Property

        ''' <summary>
        ''' Opens Library.db in the folder, creating the folder and a version 3 library when they
        ''' are absent, and makes sure the Photos, Thumbnails and Thumbnails\Temp folders exist.
        ''' </summary>
        Public Shared Sub Initialize(ByVal libraryFolderPath As String)
            _libraryFolderPath = libraryFolderPath
            Directory.CreateDirectory(Path.Combine(libraryFolderPath, "Photos"))
            Directory.CreateDirectory(Path.Combine(libraryFolderPath, "Thumbnails", "Temp"))
            _libraryDatabase = New SqliteDatabase(Path.Combine(libraryFolderPath, "Library.db"), "Library.sql")
        End Sub

        ''' <summary>
        ''' The library's schema version; 1 for a library without a Version table.
        ''' </summary>
        Public Shared Function GetVersion() As Integer
            If CLng(_libraryDatabase.ExecuteScalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = 'Version'")) = 0 Then
                Return 1
            End If
            Return CInt(_libraryDatabase.ExecuteScalar("SELECT VersionNumber FROM Version"))
        End Function

        Public Shared Sub Close()
            _libraryDatabase.Close()
        End Sub

    End Class

End Namespace
