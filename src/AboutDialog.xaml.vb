' Shows the About window with the application's version and two buttons, one opening a web page
' and one closing the window. Once the native window exists, OnSourceInitialized gives it a
' dialog-style frame, strips its title-bar icons, then has Windows redraw the frame so the changes
' show.
Imports System.Runtime.InteropServices
Imports System.Windows.Interop

Public Class AboutDialog
    Private Const GWL_STYLE As Integer = -16
    Private Const GWL_EXSTYLE As Integer = -20

    Private Const WS_SYSMENU As UInt32 = &H80000

    Private Const WS_EX_DLGMODALFRAME As UInt32 = &H1UI

    ' SetWindowPos Flags
    Private Const SWP_NOSIZE As UInt32 = &H1
    Private Const SWP_NOMOVE As UInt32 = &H2
    Private Const SWP_NOZORDER As UInt32 = &H4
    Private Const SWP_NOACTIVATE As UInt32 = &H10
    Private Const SWP_FRAMECHANGED As UInt32 = &H20
    Private Const SWP_NOREPOSITION As UInt32 = &H200

    Private Const WM_SETICON As UInt32 = &H80

    <DllImport("user32.dll")> _
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As UInt32
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As UInt32) As Integer
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInt32) As Boolean
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' This runs here rather than in the constructor because the native window handle only exists
    ''' once the window source is initialized.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)

        Dim helper As WindowInteropHelper = New WindowInteropHelper(Me)
        Dim hwnd As IntPtr = helper.Handle

        ' OR-ing into the current extended style keeps every bit already set and adds only the
        ' modal-frame bit.
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        ' A wParam of 0 targets the small icon and 1 the big icon; passing a zero icon handle
        ' clears each.
        SendMessage(hwnd, WM_SETICON, CType(0, IntPtr), IntPtr.Zero)
        SendMessage(hwnd, WM_SETICON, CType(1, IntPtr), IntPtr.Zero)

        ' Frame style changes take effect only after SetWindowPos with SWP_FRAMECHANGED; the other
        ' flags leave position, size, z-order and activation alone.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0,
                        SWP_FRAMECHANGED Or SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_NOREPOSITION)
    End Sub

    ''' <summary>
    ''' My.Application returns the application object, so the text comes from its Version field,
    ''' e.g. "Version 1.1.1".
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        VersionTextBlock.Text = "Version " & My.Application.Version
    End Sub

    ''' <summary>
    ''' Process.Start hands the address to the system's default handler for it.
    ''' </summary>
    Private Sub WebsiteButton_Click()
        Process.Start("http://www.cookbook-author.example/quabelixcookbook")
    End Sub

    Private Sub CloseButton_Click()
        Close()
    End Sub
End Class
