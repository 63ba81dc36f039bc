' Modal dialog in which the user picks which of the selected tag names a merge keeps; the choice
' is exposed through MergeName once ShowDialog returns True. When the native window is created, it
' calls user32 to remove the window icons and add the dialog frame style.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Public Class MergeTagsDialog
  Inherits System.Windows.Window

  <DllImport("user32.dll")> _
  Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As UInteger
  End Function

  <DllImport("user32.dll")> _
  Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As UInteger) As Integer
  End Function

  <DllImport("user32.dll")> _
  Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
  End Function

  Private Const WM_SETICON As UInteger = &H80UI
  Private Const GWL_STYLE As Integer = -16
  Private Const GWL_EXSTYLE As Integer = -20
  Private Const WS_SYSMENU As UInteger = &H80000UI
  Private Const WS_EX_DLGMODALFRAME As UInteger = &H1UI

  ''' <summary>
  ''' Runs once the native window handle exists, the earliest point the style calls can target it.
  ''' </summary>
  Protected Overrides Sub OnSourceInitialized(ByVal e As System.EventArgs)
    Dim helper As WindowInteropHelper = New WindowInteropHelper(Me)

    Dim hwnd As IntPtr = helper.Handle

    SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE))

    ' Sending a zero icon handle clears that icon slot.
    SendMessage(hwnd, WM_SETICON, New IntPtr(0), IntPtr.Zero) '//Title bar icon
    SendMessage(hwnd, WM_SETICON, New IntPtr(1), IntPtr.Zero) '//Alt Tab Icon

    ' ORing into the current extended style keeps its other bits.
    SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

    MyBase.OnSourceInitialized(e)
  End Sub

  Private Sub MergeButton_Click()
    DialogResult = True
    Close()
  End Sub

  Private Sub CancelButton_Click()
    DialogResult = False
    Close()
  End Sub

  Public MergeName As String

  Public Sub New(ByVal names As IEnumerable(Of String))
    InitializeComponent()

    MergeLabel.Content = "Merge user categories into:"
    For Each name As String In names
      MergeComboBox.Items.Add(name)
    Next
    ' Preselects the first name so Merge works without the user choosing.
    MergeComboBox.SelectedIndex = 0
    MergeComboBox.Focus()
  End Sub

  Private Sub MergeButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    ' The caller reads MergeName only when DialogResult is True.
    MergeName = CStr(MergeComboBox.SelectedItem)
    DialogResult = True
    Close()
  End Sub
End Class
