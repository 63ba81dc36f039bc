' A product key dialog. The Register button is enabled only while the trimmed text passes the
' format check. Clicking it runs full validation, then stores the hyphen-free key as Base64 in the
' registry and in the user settings before closing with DialogResult True. OnSourceInitialized
' uses Win32 calls to give the window a dialog frame with no icon.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports QuabeLix.Database

Public Class RegistrationDialog

    ''' <summary>
    ''' GetWindowLong and SetWindowLong are paired for a read-modify-write of the extended style
    ''' bits.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
    Private Shared Function GetWindowLong( _
    ByVal hwnd As IntPtr, ByVal nIndex As Integer) As UInteger
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowLong")> _
    Private Shared Function SetWindowLong( _
    ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As UInteger) As Integer
    End Function

    ''' <summary>
    ''' WM_SETICON is sent twice with a null icon, once with wParam 0 and once with wParam 1, to
    ''' clear both window icons.
    ''' </summary>
    Private Const WM_SETICON As UInteger = &H80

    ''' <summary>
    ''' This is -16 written as a 32-bit two's-complement hex literal; GWL_EXSTYLE is -20 the same
    ''' way.
    ''' </summary>
    Private Const GWL_STYLE As Integer = &HFFFFFFF0

    Private Const GWL_EXSTYLE As Integer = &HFFFFFFEC

    Const WS_SYSMENU As UInteger = &H80000

    Const WS_EX_DLGMODALFRAME As UInteger = &H1

    Const SWP_NOSIZE As UInteger = &H1

    Const SWP_NOMOVE As UInteger = &H2

    Const SWP_NOZORDER As UInteger = &H4

    Const SWP_NOACTIVATE As UInteger = &H10

    Const SWP_FRAMECHANGED As UInteger = &H20

    Const SWP_NOREPOSITION As UInteger = &H200

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowPos")> _
        Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal _
            hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As _
            Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags _
            As UInteger) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInteger, _
       ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The window handle exists only once the source is initialized, so this is the earliest point
    ''' where the Win32 calls can act on it.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As System.EventArgs)

        MyBase.OnSourceInitialized(e)

        Dim helper As New WindowInteropHelper(Me)
        Dim hwnd As IntPtr = helper.Handle

        SetWindowLong(hwnd, GWL_EXSTYLE, _
          GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        SendMessage(hwnd, WM_SETICON, _
         New IntPtr(0), IntPtr.Zero)
        SendMessage(hwnd, WM_SETICON, _
         New IntPtr(1), IntPtr.Zero)

        ' Style changes reach the frame only after SetWindowPos with SWP_FRAMECHANGED. The other
        ' flags keep size, position, z-order and activation unchanged.
        SetWindowPos(hwnd, IntPtr.Zero, 0, 0, 0, 0, _
          SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOZORDER Or _
          SWP_NOACTIVATE Or SWP_FRAMECHANGED Or SWP_NOREPOSITION)
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' Do not permit registration until a valid key is given. 
        RegisterButton.IsEnabled = False

        ' The descriptor's value-changed callback runs on every change to Text, including changes
        ' made in code.
        Dim tbtd As System.ComponentModel.DependencyPropertyDescriptor = _
            System.ComponentModel.DependencyPropertyDescriptor.FromProperty( _
                TextBox.TextProperty, GetType(TextBox))

        ' Add handler for Text property changes
        tbtd.AddValueChanged(ProductKeyTextBox, _
                    AddressOf ProductKeyTextBox_TextChanged)
    End Sub

    Private Sub RegistrationDialog_Loaded()

        ProductKeyTextBox.Focus()

    End Sub

    Private Sub ProductKeyTextBox_TextChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs)

        ' This is a format check only: exactly 25 code characters, with hyphens ignored, compared
        ' case-sensitively with Letters.
        RegisterButton.IsEnabled = ProductCodeValidator.IsFormatValid(ProductKeyTextBox.Text.Trim)

    End Sub

    Private Sub RegisterButton_Click()

        If ProductCodeValidator.Validate(ProductKeyTextBox.Text.Trim) Then

            ' Register user settings
            Dim encodedBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(ProductCodeValidator.ToCanonicalString(ProductKeyTextBox.Text.Trim))
            ' The ASCII bytes of the 25-character key produce 36 Base64 characters.
            Dim encryptedKey As String = Convert.ToBase64String(encodedBytes)
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\QuabeLix Software\QuabeLix Cookbook\1.0", "Value1", encryptedKey)

            ' Store the key in the user settings
            Settings.UserSetting.UserSettings("Value1").TextValue = encryptedKey
            Settings.UserSetting.UserSettings("Value1").Update()

            ' Close dialog and launch app
            Me.DialogResult = True
            Me.Close()

        Else

            ' The dialog stays open so the key can be corrected.
            MessageBox.Show("Invalid product key.")
            ProductKeyTextBox.Focus()

        End If

    End Sub

    Private Sub CancelButton_Click()

        ' The dialog closes without setting DialogResult, so ShowDialog returns False.
        Me.Close()

    End Sub

    ' Accept only dashes and valid letters
    Private Sub ProductKeyTextBox_PreviewTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)

        For Each c As Char In e.Text
            If Not c = "-" Then
                ' Characters are compared after uppercasing, so lowercase letters are accepted. A
                ' single invalid character blocks the whole composed input.
                If Not ProductCodeValidator.Letters.Contains(Char.ToUpperInvariant(c)) Then e.Handled = True
            End If
        Next

    End Sub

End Class
