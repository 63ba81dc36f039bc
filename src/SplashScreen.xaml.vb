' Shows startup progress for an Initializer passed to the constructor, which subscribes to its
' ProgressChanged and Completed events. SplashScreen_Loaded starts the loading. Each progress
' update sets the message text and the progress bar, and Completed closes the window. The
' constructor also fills in the version label, and a button opens a web page.
Partial Public Class SplashScreen

    Private _initializer As Initializer

    Public Sub New(ByVal initializer As Initializer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        VersionTextBlock.Text = "Version " & My.Application.Version

        _initializer = initializer
        AddHandler _initializer.ProgressChanged, AddressOf Me.ProgressChanged
        AddHandler _initializer.Completed, AddressOf Me.Completed

    End Sub

    Public Sub SplashScreen_Loaded()
        _initializer.Initialize()
    End Sub

    Private Sub WebsiteButton_Click()
        Process.Start("http://www.cookbook-author.example/quabelixcookbook")
    End Sub

    Private Sub ProgressChanged(ByVal message As String, ByVal progressPercentage As Integer)

        InitializerMessageTextBlock.Text = message
        InitializerProgressBar.Value = progressPercentage

    End Sub

    Private Sub Completed()

        Close()

    End Sub

End Class
