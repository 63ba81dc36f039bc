''' <summary>
''' A dialog that downloads the file at a given address to a local path, shows progress, and closes
''' with a result. The constructor only stores the address and target path. The download starts the
''' first time the window is activated. Progress events update the text and the bar. DialogResult is
''' True only when the download completes without error; Cancel sets it False.
''' </summary>
Public Class DownloadBox

    Private _client As System.Net.WebClient

    Private _address As String

    Private _fileName As String

    Public Sub New(ByVal address As String, ByVal fileName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        _address = address
        _fileName = fileName
    End Sub

    Private Sub DownloadBox_Activated()
        ' Activated fires every time the window regains focus, so this guard ensures only one
        ' client and one download are ever started.
        If _client IsNot Nothing Then Return
        _client = New System.Net.WebClient()
        _client.Headers.Add("user-agent", My.Application.UserAgentString)
        ' NoCacheNoStore makes the client fetch from the server rather than a cached copy.
        _client.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
        AddHandler _client.DownloadProgressChanged, AddressOf ProgressChanged
        AddHandler _client.DownloadFileCompleted, AddressOf DownloadCompleted
        _client.DownloadFileAsync(New Uri(_address), _fileName)
        Me.MessageTextBlock.Text = "Downloading update..."
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me._client.CancelAsync()
        Me._client.Dispose()
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub ProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        ' Integer division by 1000, so 2,500,000 bytes shows as 2500 KB.
        Me.MessageTextBlock.Text = [String].Format("Downloading update: {0} of {1} KB downloaded.", e.BytesReceived \ 1000, e.TotalBytesToReceive \ 1000)
        Me.DownloadProgressBar.Value = e.ProgressPercentage
    End Sub

    Private Sub DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' A cancelled completion is ignored because CancelButton_Click has already set the result
        ' and closed. The IsVisible check skips completions that arrive after the window is gone.
        If Me.IsVisible AndAlso Not e.Cancelled Then
            _client.Dispose()
            Me.DialogResult = (e.Error Is Nothing)
            Me.Close()
        End If
    End Sub

End Class
