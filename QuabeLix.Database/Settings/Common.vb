Namespace Settings

    ''' <summary>
    ''' Holds the connection to the settings database: the user's settings, the styles and the
    ''' colour schemes. All Settings classes use this one connection, so a caller's transaction
    ''' covers every change it makes to them.
    ''' </summary>
    Public NotInheritable Class Common

        Private Shared _settingsDatabase As SqliteDatabase

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property SettingsDatabase As SqliteDatabase
            Get
                Return _settingsDatabase
            End Get
        End Property

        ''' <summary>
        ''' Opens Settings.db in the folder, creating the folder and, from Settings.sql, the file
        ''' when they are absent. This is the first database opened at start-up.
        ''' </summary>
        Public Shared Sub Initialize(ByVal applicationDataFolderPath As String)
            Directory.CreateDirectory(applicationDataFolderPath)
            _settingsDatabase = New SqliteDatabase(Path.Combine(applicationDataFolderPath, "Settings.db"), "Settings.sql")
        End Sub

        Public Shared Sub Close()
            _settingsDatabase.Close()
        End Sub

    End Class

End Namespace
