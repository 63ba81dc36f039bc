' Edits a length typed in inches and exposes it scaled by 96 per inch, with keystrokes limited to
' digits and an optional dot. Every read of Value or InchValue also stores the parsed amount in
' _previousValue. LostFocus relies on that stored amount to restore bad text and to decide whether
' to raise ValueChanged.
Imports System.Windows
Imports System.Windows.Input

Public Class LengthBox

    Public Event ValueChanged()

    Private _acceptDecimal As Boolean = True
    Private _previousValue As Double

    Public Property Value As Double
        Get
            Dim inches As Double
            If Double.TryParse(uxTextBox.Text, inches) Then
                _previousValue = inches * 96
                Return inches * 96
            Else
                ' Caching 0 here means that if Value is read while the text is invalid, a later
                ' LostFocus restores the text to "0".
                _previousValue = 0
                Return 0
            End If
        End Get
        Set(value As Double)
            ' Format rounds to two decimals, so setting 100 shows "1.04" and Value then reads back
            ' 99.84, not 100.
            uxTextBox.Text = Format(value / 96, "0.##")
            ' The value shown becomes the last good value, which LostFocus compares against.
            _previousValue = Me.Value
        End Set
    End Property

    Public ReadOnly Property InchValue As Double
        Get
            Dim inches As Double
            If Double.TryParse(uxTextBox.Text, inches) Then
                _previousValue = inches * 96
                Return inches
            Else
                _previousValue = 0
                Return 0
            End If
        End Get
    End Property

    Private Sub uxTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim inches As Double
        If Not Double.TryParse(uxTextBox.Text, inches) Then
            uxTextBox.Text = Format(_previousValue / 96, "0.##")
        End If
        ' Copied before Me.Value is read on the next line, because that read overwrites
        ' _previousValue with the current text.
        Dim previousValue = _previousValue
        If previousValue <> Me.Value Then
            RaiseEvent ValueChanged()
        End If
    End Sub

    Public Property AcceptDecimal As Boolean
        Get
            Return _acceptDecimal
        End Get
        Set(value As Boolean)
            _acceptDecimal = value
        End Set
    End Property

    Private Sub uxTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles uxTextBox.PreviewTextInput
        For Each ch As Char In e.Text
            If Not Char.IsDigit(ch) Then
                If _acceptDecimal AndAlso ch = "." Then
                    Continue For
                End If
                ' A single rejected character cancels the whole composition, so "1a" arriving
                ' together is dropped entirely.
                e.Handled = True
            End If
        Next
    End Sub

End Class
