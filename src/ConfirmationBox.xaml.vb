' Shows a modal confirmation with a caller-given title, message and affirmative caption, plus an
' optional system warning icon. Once the native window exists, OnSourceInitialized gives it a
' dialog frame, removes its title-bar icons and redraws the frame, as the About dialog does. The
' caller reads the answer from ShowDialog: True after OK, otherwise False.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports System.Drawing
Imports System.Windows.Media.Imaging

Partial Public Class ConfirmationBox
    Private Const WM_SETICON As UInt32 = &H80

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

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)

        Dim helper As WindowInteropHelper = New WindowInteropHelper(Me)
        Dim hwnd As IntPtr = helper.Handle

        ' Adds the modal-frame bit while keeping all existing extended-style bits.
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        ' A wParam of 0 targets the small icon and 1 the big one; a zero handle clears each.
        SendMessage(hwnd, WM_SETICON, CType(0, IntPtr), IntPtr.Zero)
        SendMessage(hwnd, WM_SETICON, CType(1, IntPtr), IntPtr.Zero)

        ' SWP_FRAMECHANGED makes the new style take effect; the other flags leave position, size,
        ' z-order and activation alone.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0,
                        SWP_FRAMECHANGED Or SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_NOREPOSITION)


    End Sub

    Public Sub New(ByVal title As String, ByVal message As String, ByVal affirmativeCaption As String, Optional ByVal showWarningIcon As Boolean = True)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Title = title
        MessageTextBlock.Text = message
        OKButton.Content = affirmativeCaption
        ' The standard Windows warning icon is converted from its icon handle into a WPF bitmap at
        ' its native size.
        WarningImage.Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(SystemIcons.Warning.Handle, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)

        If Not showWarningIcon Then
            ' Hiding collapses the icon's grid column to zero width; the image itself stays in
            ' place but takes no space.
            WarningColumn.Width = New GridLength(0)
        End If
    End Sub

    Private Sub OKButton_Click()
        ' Setting DialogResult to True is what makes ShowDialog return True.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub CancelButton_Click()
        ' Closing without setting DialogResult makes ShowDialog return False.
        Me.Close()
    End Sub

End Class
