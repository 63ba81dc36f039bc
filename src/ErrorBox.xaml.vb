' Shows a modal error window with the system error icon, a message and details.
' OnSourceInitialized is the first point where WindowInteropHelper yields a window handle, so the
' Win32 frame and icon changes are made there. ShowErrorBox builds the window and shows it.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class ErrorBox

    Private Const WM_SETICON As UInt32 = &H80

    Private Const GWL_STYLE As Int32 = -16
    Private Const GWL_EXSTYLE As Int32 = -20

    Private Const WS_SYSMENU As UInt32 = &H80000
    Private Const WS_EX_DLGMODALFRAME As UInt32 = &H1

    Private Const SWP_NOSIZE As UInt32 = &H1
    Private Const SWP_NOMOVE As UInt32 = &H2
    Private Const SWP_NOZORDER As UInt32 = &H4
    Private Const SWP_NOACTIVATE As UInt32 = &H10
    Private Const SWP_FRAMECHANGED As UInt32 = &H20
    Private Const SWP_NOREPOSITION As UInt32 = &H200

    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        MyBase.OnSourceInitialized(e)
        Dim hwnd As IntPtr = New WindowInteropHelper(Me).Handle

        ' The existing extended style is read and ORed with WS_EX_DLGMODALFRAME so that no other
        ' style bits are lost.
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        ' WM_SETICON with a zero icon handle, sent for the small icon (wParam 0) and for the big
        ' icon (wParam 1), clears the window's title-bar icon.
        SendMessage(hwnd, WM_SETICON, New IntPtr(0), IntPtr.Zero)
        SendMessage(hwnd, WM_SETICON, New IntPtr(1), IntPtr.Zero)
        ' The style change only reaches the frame after SetWindowPos with SWP_FRAMECHANGED. The
        ' other flags leave position, size, z-order and activation unchanged.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_FRAMECHANGED Or SWP_NOREPOSITION)
    End Sub

    <DllImport("user32.dll")> _
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32) As UInt32
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As UInt32) As Int32
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Int32, ByVal Y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal uFlags As UInt32) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Public Sub New(ByVal message As String, ByVal details As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' The system error icon's handle is turned into a WPF bitmap at its own size.
        Me.ErrorImage.Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(System.Drawing.SystemIcons.[Error].Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        Me.MessageTextBlock.Text = message
        Me.DetailsTextBlock.Text = details
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub CloseButton_Click()
        Me.Close()
    End Sub

    Public Shared Sub ShowErrorBox(ByVal owner As Window, ByVal message As String, ByVal details As String)
        Dim errorBox = New ErrorBox(message, details)
        ' WPF refuses an Owner that has not been shown, so a missing or hidden owner leaves the
        ' box unowned. ShowDialog then blocks until the box closes.
        If owner IsNot Nothing AndAlso owner.IsVisible Then
            errorBox.Owner = owner
        End If
        errorBox.ShowDialog()
    End Sub

End Class
