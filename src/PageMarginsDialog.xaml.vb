' Shows a modal dialog whose native window is adjusted through Win32 once its handle exists. Both
' window icons are cleared and the dialog-modal frame extended style is added. The OK and Cancel
' handlers set DialogResult and close, so ShowDialog returns true or false to the caller.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Public Class PageMarginsDialog
    Inherits Window

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    <DllImport("user32.dll")> Private Shared Function GetWindowLong(hwnd As IntPtr, nIndex As Integer) As UInteger
    End Function
    <DllImport("user32.dll")> Private Shared Function SetWindowLong(hwnd As IntPtr, nIndex As Integer, dwNewLong As UInteger) As Integer
    End Function
    <DllImport("user32.dll")> Private Shared Function SendMessage(hwnd As IntPtr, msg As UInteger, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    Private Const WM_SETICON As UInteger = &H80
    Private Const GWL_STYLE As Integer = -16
    Private Const GWL_EXSTYLE As Integer = -20
    Private Const WS_SYSMENU As UInteger = &H80000
    Private Const WS_EX_DLGMODALFRAME As UInteger = &H1

    ''' <summary>
    ''' OnSourceInitialized runs after the native handle is created, which the Win32 calls below
    ''' need.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        Dim helper As New WindowInteropHelper(Me)
        Dim hwnd As IntPtr = helper.Handle
        SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE))
        ' wParam 0 selects the small icon and 1 the large one; a zero icon handle removes each.
        SendMessage(hwnd, WM_SETICON, CType(0, IntPtr), IntPtr.Zero)
        SendMessage(hwnd, WM_SETICON, CType(1, IntPtr), IntPtr.Zero)
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)
        MyBase.OnSourceInitialized(e)
    End Sub

    Private Sub OKButton_Click()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub CancelButton_Click()
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
