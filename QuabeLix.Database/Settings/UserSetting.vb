Namespace Settings

    ''' <summary>
    ''' One named setting. Each setting uses the one value property that suits it; all four are
    ''' stored. The Shared dictionary holds every setting, loaded by Initialize.
    ''' </summary>
    Public Class UserSetting

        Private Shared _userSettings As New Dictionary(Of String, UserSetting)

        Private _key As String

        Public Sub New(ByVal key As String)
            _key = key
        End Sub

        Public Property TextValue As String = ""

        Public Property IntegerValue As Integer

        Public Property BooleanValue As Boolean

        Public Property DoubleValue As Double

        ''' <summary>
        ''' Key (exact, case-sensitive) to setting.
        ''' </summary>
        Public Shared ReadOnly Property UserSettings As Dictionary(Of String, UserSetting)
            Get
                Return _userSettings
            End Get
        End Property

        ''' <summary>
        ''' Clears the cache and loads it from the UserSetting table.
        ''' </summary>
        Public Shared Sub Initialize()
            _userSettings.Clear()
            Using cmd = Common.SettingsDatabase.GetSqliteCommand("SELECT Key, TextValue, IntegerValue, BooleanValue, DoubleValue FROM UserSetting")
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim s = New UserSetting(rdr.GetString(0)) With {
                            .TextValue = rdr.GetString(1),
                            .IntegerValue = rdr.GetInt32(2),
                            .BooleanValue = (rdr.GetString(3) = "True"),
                            .DoubleValue = rdr.GetDouble(4)}
                        _userSettings.Add(s._key, s)
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Stores a new setting and adds it to UserSettings.
        ''' </summary>
        Public Sub Insert()
            Common.SettingsDatabase.ExecuteScalar("INSERT INTO UserSetting (Key, TextValue, IntegerValue, BooleanValue, DoubleValue) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                                  _key, TextValue, IntegerValue, BooleanValue.ToString(), DoubleValue)
            _userSettings.Add(_key, Me)
        End Sub

        ''' <summary>
        ''' Writes the current values of this setting.
        ''' </summary>
        Public Sub Update()
            Common.SettingsDatabase.ExecuteScalar("UPDATE UserSetting SET TextValue = @p1, IntegerValue = @p2, BooleanValue = @p3, DoubleValue = @p4 WHERE Key = @p0",
                                                  _key, TextValue, IntegerValue, BooleanValue.ToString(), DoubleValue)
        End Sub

    End Class

End Namespace
