Public Class MediaSize
    ''' <summary>The name of the size in the print ticket.</summary>
    Public Name As String
    ''' <summary>The name shown in the paper size list.</summary>
    Public DisplayName As String
    ''' <summary>Width in micrometres.</summary>
    Public Width As Integer
    ''' <summary>Height in micrometres.</summary>
    Public Height As Integer

    ''' <summary>Width in pixels.</summary>
    Public ReadOnly Property PixelWidth As Double
        Get
            ' VB "/" divides as Double, so nothing truncates; 25400 units make one inch at 96
            ' pixels, e.g. 50800 gives 192.
            Return Width / 25400 * 96
        End Get
    End Property
    ''' <summary>Height in pixels.</summary>
    Public ReadOnly Property PixelHeight As Double
        Get
            ' Uses the same scale as the width, so both sides stay in proportion.
            Return Height / 25400 * 96
        End Get
    End Property
End Class
