' Edits a whole number as text. Typing is limited to digits, and Value parses the text with
' Int32.TryParse. Losing focus clears text that does not parse and then raises ValueChanged.
Imports QuabeLix.Utilities

Public Class WholeNumberBox

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


#Region "Properties"
    Public Property Value() As Int32?
        Get
            Dim number As Int32
            If Int32.TryParse(uxTextBox.Text, number) Then
                Return number
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Int32?)
            ' A value set from code is written with ToString, so a negative number shows its minus
            ' sign even though a minus cannot be typed.
            uxTextBox.Text = If(value.HasValue, value.Value.ToString(), "")
        End Set
    End Property

#End Region

#Region "Events"
    Public Event ValueChanged()

#End Region

#Region "Event Handlers"

    Private Sub uxTextBox_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim temp As Int32
        ' This catches text that passed the digit filter but does not fit in Int32, such as
        ' "9999999999", which is cleared here and reads as Nothing.
        If Not Int32.TryParse(uxTextBox.Text, temp) Then
            uxTextBox.Text = ""
        End If
        RaiseEvent ValueChanged()
    End Sub


    Private Sub uxTextBox_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs) Handles uxTextBox.PreviewTextInput
        ' If any character of the input is not a digit, the whole input is rejected.
        For Each c As Char In e.Text
            If Not Char.IsDigit(c) Then
                e.Handled = True
            End If
        Next
    End Sub

#End Region

End Class
