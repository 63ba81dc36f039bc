''' <summary>
''' Modal colour picker for the colours of a colour scheme: shows the colour, offers a set of
''' common colours and takes any colour typed as "#AARRGGBB". OK returns the colour in
''' SelectedColor; Cancel leaves SelectedColor as it was.
''' </summary>
Public Class ColorsWindow

    ''' <summary>The colours offered as buttons, in the order shown.</summary>
    Private Shared ReadOnly CommonColors As Color() = {
        Colors.Black, Colors.DimGray, Colors.Gray, Colors.Silver, Colors.Gainsboro, Colors.WhiteSmoke, Colors.White, Colors.Ivory,
        Colors.Maroon, Colors.DarkRed, Colors.Red, Colors.OrangeRed, Colors.DarkOrange, Colors.Orange, Colors.Gold, Colors.Yellow,
        Colors.SaddleBrown, Colors.Sienna, Colors.Peru, Colors.Tan, Colors.Beige, Colors.Linen, Colors.Olive, Colors.YellowGreen,
        Colors.DarkGreen, Colors.Green, Colors.ForestGreen, Colors.SeaGreen, Colors.MediumSeaGreen, Colors.LightGreen, Colors.Teal, Colors.DarkCyan,
        Colors.Navy, Colors.DarkBlue, Colors.MediumBlue, Colors.Blue, Colors.RoyalBlue, Colors.SteelBlue, Colors.CornflowerBlue, Colors.LightSteelBlue,
        Colors.Indigo, Colors.Purple, Colors.DarkMagenta, Colors.DarkViolet, Colors.MediumOrchid, Colors.Plum, Colors.Crimson, Colors.Pink}

    ''' <summary>The colour shown, changed by the buttons and the text box.</summary>
    Private _color As Color

    Private _selectedColor As SchemeColor

    ''' <summary>
    ''' The colour given to the constructor, or the chosen one once OK was clicked.
    ''' </summary>
    Public ReadOnly Property SelectedColor As SchemeColor
        Get
            Return _selectedColor
        End Get
    End Property

    Public Sub New(ByVal color As SchemeColor, ByVal title As String)
        InitializeComponent()

        Me.Title = title
        _selectedColor = color

        For Each c In CommonColors
            Dim b As New Button()
            b.Width = 24
            b.Height = 24
            b.Tag = c
            b.ToolTip = New SchemeColor(c).ToString()
            b.Content = New Border() With {.Width = 16, .Height = 16, .Background = New SolidColorBrush(c)}
            CommonColorsPanel.Children.Add(b)
        Next

        ' Setting the text shows the colour through ColorTextBox_TextChanged.
        ColorTextBox.Text = color.ToString()
        ColorTextBox.SelectAll()
    End Sub

    Private Sub CommonColor_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim b = TryCast(e.OriginalSource, Button)
        If b IsNot Nothing AndAlso TypeOf b.Tag Is Color Then
            ColorTextBox.Text = New SchemeColor(CType(b.Tag, Color)).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Shows the typed colour when the text reads as one ("#AARRGGBB", "#RRGGBB" or a colour
    ''' name); while it does not, OK is disabled.
    ''' </summary>
    Private Sub ColorTextBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        Try
            _color = New SchemeColor(ColorTextBox.Text.Trim()).Color
            CurrentColorBorder.Background = New SchemeColor(_color).GetDisplayBrush()
            OKButton.IsEnabled = True
        Catch ex As Exception
            OKButton.IsEnabled = False
        End Try
    End Sub

    Private Sub OKButton_Click()
        _selectedColor = New SchemeColor(_color)
        ' DialogResult can be set only on a window opened with ShowDialog; otherwise it throws.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub CancelButton_Click()
        Me.DialogResult = False
        Me.Close()
    End Sub

End Class
