' Edits a time value as text. Value parses the text with TryParseTime, and when Value is set it
' writes the number back in the format named by the EditTimeFormat user setting. Losing focus
' rewrites whatever was typed into that format, or clears it if it cannot be parsed, and then
' raises ValueChanged.
Imports QuabeLix.Utilities.Time
Imports QuabeLix.Database

Public Class TimeBox

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Properties"
    ''' <summary>
    ''' Reads as Nothing whenever the current text does not parse, including empty text.
    ''' </summary>
    Public Property Value() As Int32?
        Get
            Dim t As Int32
            If TryParseTime(uxTextBox.Text, t) Then
                Return t
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Int32?)
            If value.HasValue Then
                ' Only "DaysHoursMinutes", "DHrMin" and "Colon" are recognized; any other setting
                ' value leaves the text as it was.
                Select Case Settings.UserSetting.UserSettings.Item("EditTimeFormat").TextValue
                    Case "DaysHoursMinutes"
                        uxTextBox.Text = FormatTime(value.Value, TimeFormat.DaysHoursMinutes)
                    Case "DHrMin"
                        uxTextBox.Text = FormatTime(value.Value, TimeFormat.DHrMin)
                    Case "Colon"
                        uxTextBox.Text = FormatTime(value.Value, TimeFormat.Colon)
                End Select
            Else
                uxTextBox.Text = ""
            End If

        End Set
    End Property

#End Region

#Region "Events"
    Public Event ValueChanged()

#End Region

#Region "Event Handlers"

    Private Sub uxTextBox_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim t As Int32
        If TryParseTime(uxTextBox.Text, t) Then
            ' This uses the same format choice as the Value setter, so typed input ends up looking
            ' the same as a value set from code.
            Select Case Settings.UserSetting.UserSettings.Item("EditTimeFormat").TextValue
                Case "DaysHoursMinutes"
                    uxTextBox.Text = FormatTime(t, TimeFormat.DaysHoursMinutes)
                Case "DHrMin"
                    uxTextBox.Text = FormatTime(t, TimeFormat.DHrMin)
                Case "Colon"
                    uxTextBox.Text = FormatTime(t, TimeFormat.Colon)
            End Select
        Else
            uxTextBox.Text = ""
        End If
        ' Raised on every loss of focus, whether or not the value changed.
        RaiseEvent ValueChanged()
    End Sub

#End Region

End Class
