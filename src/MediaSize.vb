Public Class MediaSize
    ''' <summary>Название.</summary>
    Public Name As String
    ''' <summary>Название.</summary>
    Public DisplayName As String
    ''' <summary>Ширина в хундерменах.</summary>
    Public Width As Integer
    ''' <summary>Высота в хундерменах.</summary>
    Public Height As Integer

    ''' <summary>Ширина в пикселах.</summary>
    Public ReadOnly Property PixelWidth As Double
        Get
            ' VB "/" divides as Double, so nothing truncates; 25400 units make one inch at 96
            ' pixels, e.g. 50800 gives 192.
            Return Width / 25400 * 96
        End Get
    End Property
    ''' <summary>Высота в пикселах.</summary>
    Public ReadOnly Property PixelHeight As Double
        Get
            ' Uses the same scale as the width, so both sides stay in proportion.
            Return Height / 25400 * 96
        End Get
    End Property
End Class
