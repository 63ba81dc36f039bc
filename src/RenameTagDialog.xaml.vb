' Modal WPF dialog that asks for a new tag name, prefilling and selecting the current name. The
' trimmed result is returned through the public NewName field with DialogResult True. Typed text
' is trimmed, lowercased and checked against the reserved names given to the constructor, and
' blank or reserved input disables Rename and makes Enter do nothing. Once the native window
' exists, Win32 calls clear the title-bar icons and add a dialog-modal frame.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop

Public Class RenameTagDialog

#Region "Constants"

    Private Const WM_SETICON As UInt32 = &H80
    Private Const GWL_STYLE As Int32 = -16
    Private Const GWL_EXSTYLE As Int32 = -20
    Private Const WS_SYSMENU As UInt32 = &H80000
    Private Const WS_EX_DLGMODALFRAME As UInteger = &H1

#End Region

#Region "API to remove icon from dialog title bar."

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32) As UInt32
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As UInt32) As Int32
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Runs after the HWND is created, the first point where WindowInteropHelper returns a usable
    ''' handle.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)

        Dim InteropHelperWindow As New WindowInteropHelper(Me)
        Dim WindowHandle As IntPtr = InteropHelperWindow.Handle
        SetWindowLong(WindowHandle, GWL_STYLE, GetWindowLong(WindowHandle, GWL_STYLE))
        ' A wParam of 0 targets the small icon and 1 the large one; sending a null icon handle
        ' clears each.
        SendMessage(WindowHandle, WM_SETICON, IntPtr.Zero, IntPtr.Zero)
        SendMessage(WindowHandle, WM_SETICON, New IntPtr(1), IntPtr.Zero)
        ' OR-ing keeps the existing extended-style bits while adding the modal frame, which shows
        ' no title-bar icon.
        SetWindowLong(WindowHandle, GWL_EXSTYLE, GetWindowLong(WindowHandle, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        MyBase.OnSourceInitialized(e)

    End Sub

#End Region

    Private _reservedNames As IEnumerable(Of String)

    Public NewName As String

    Private Sub RenameButton_Click()

        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub CancelButton_Click()

        Me.DialogResult = False
        Me.Close()

    End Sub

    Public Sub New(ByVal name As String, ByVal reservedNames As IEnumerable(Of String))

        InitializeComponent()

        ' Each later check enumerates this sequence. Entries should be lowercase, because typed
        ' text is lowercased first: " Dessert " becomes "dessert" and matches "dessert".
        _reservedNames = reservedNames

        Me.NewNameLabel.Content = "Rename " + name + " to: "
        Me.NewNameTextBox.Text = name
        Me.NewNameTextBox.SelectAll()
        Me.NewNameTextBox.Focus()

    End Sub

    Private Sub NewNameTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)

        UpdateRenameButtonIsEnabled()

    End Sub

    Private Sub NewNameTextBox_KeyDown(sender As Object, e As KeyEventArgs)

        ' Repeats the Rename button's validation so Enter cannot accept blank or reserved text.
        If e.Key = Key.Enter AndAlso Me.NewNameTextBox.Text.Trim().Length > 0 AndAlso Not _reservedNames.Contains(Me.NewNameTextBox.Text.Trim.ToLower) Then
            Me.NewName = Me.NewNameTextBox.Text.Trim
            Me.DialogResult = True
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' This handler does no checking of its own; it relies on the button being enabled only for
    ''' valid text.
    ''' </summary>
    Private Sub RenameButton_Click(sender As Object, e As RoutedEventArgs)

        Me.NewName = Me.NewNameTextBox.Text.Trim
        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub UpdateRenameButtonIsEnabled()

        Dim s As String = Me.NewNameTextBox.Text.Trim

        ' Called on every text change, so the button always reflects the current input.
        Me.RenameButton.IsEnabled = (s.Length > 0 AndAlso Not _reservedNames.Contains(s.ToLower))

    End Sub

End Class
