' A WPF dialog for editing the singular and plural text of a custom unit, showing the unit's
' standard names from Quantity beside the text boxes. Before the window appears, Win32 calls
' remove its title bar icon, and the OK and Cancel buttons set DialogResult before closing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports QuabeLix.Utilities


Partial Public Class CustomUnitEditDialog

    ' Hide window icon
    Private Declare Function GetWindowLong Lib "user32.dll" (ByVal hwnd As IntPtr, _
      ByVal nIndex As Int32) As System.UInt32

    Private Declare Function SetWindowLong Lib "user32.dll" (ByVal hwnd As IntPtr, _
      ByVal nIndex As Int32, ByVal dwNewLong As System.UInt32) As Int32

    Private Const GWL_STYLE As Int32 = (-16)
    Private Const GWL_EXSTYLE As Int32 = (-20)
    Private Const WS_SYSMENU As System.UInt32 = &H80000
    Private Const WS_EX_DLGMODALFRAME As System.UInt32 = &H1

    Const WM_SETICON As UInt32 = &H80

    ' Hide window icon
    Private Declare Function SendMessage Lib "user32.dll" (ByVal hwnd As IntPtr, _
        ByVal msg As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' The window handle only exists from this point, so the style and icon changes cannot be made
    ''' in the constructor.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        Dim hwnd As IntPtr = New WindowInteropHelper(Me).Handle

        ' Hide window's icon from titlebar
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        ' Hide window icon
        SendMessage(hwnd, WM_SETICON, CType(0, IntPtr), IntPtr.Zero)
        ' wParam 0 clears the small icon and 1 clears the big icon, so neither remains.
        SendMessage(hwnd, WM_SETICON, CType(1, IntPtr), IntPtr.Zero)

        MyBase.OnSourceInitialized(e)
    End Sub

    Public Sub New(ByVal singularText As String, ByVal pluralText As String, ByVal unitID As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        SingularUnitTextBox.Text = singularText
        PluralUnitTextBox.Text = pluralText
        ' Both labels come from the same unitID, so they always name one unit.
        SingularUnitTextBlock.Text = Quantity.UnitStringSingular(unitID)
        PluralUnitTextBlock.Text = Quantity.UnitStringPlural(unitID)

    End Sub

    Private Sub CustomUnitEditDialog_Loaded()

        SingularUnitTextBox.Focus()

    End Sub

    Private Sub OKButton_Click()

        ' With ShowDialog, this makes the call return True.
        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub CancelButton_Click()

        Me.DialogResult = False
        Me.Close()

    End Sub

End Class
