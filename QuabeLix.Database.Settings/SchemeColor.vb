''' <summary>
''' One colour of a colour scheme. It is stored as '#AARRGGBB' text.
''' </summary>
Public Class SchemeColor

    Public Sub New(ByVal value As Color)
        Color = value
    End Sub

    ''' <summary>
    ''' Reads the stored '#AARRGGBB' form.
    ''' </summary>
    Public Sub New(ByVal text As String)
        Color = CType(ColorConverter.ConvertFromString(text), Color)
    End Sub

    Public Property Color As Color

    Public ReadOnly Property IsWhite As Boolean
        Get
            Return Color = Colors.White
        End Get
    End Property

    ''' <summary>
    ''' The brush the recipe document is drawn with.
    ''' </summary>
    Public Function GetBrush() As Brush
        Dim brush = New SolidColorBrush(Color)
        brush.Freeze()
        Return brush
    End Function

    ''' <summary>
    ''' An opaque brush for the swatches of the options panel: the colour as it looks on a white
    ''' page, so a partly transparent colour shows as it will be seen.
    ''' </summary>
    Public Function GetDisplayBrush() As Brush
        Dim alpha = Color.A / 255.0
        Dim brush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(
            CByte(Color.R * alpha + 255 * (1 - alpha)),
            CByte(Color.G * alpha + 255 * (1 - alpha)),
            CByte(Color.B * alpha + 255 * (1 - alpha))))
        brush.Freeze()
        Return brush
    End Function

    Public Function Clone() As SchemeColor
        Return New SchemeColor(Color)
    End Function

    ''' <summary>
    ''' The stored form, '#AARRGGBB'.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", Color.A, Color.R, Color.G, Color.B)
    End Function

End Class
