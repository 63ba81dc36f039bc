' Implements a modal dialog that asks for a target category and a keep-tags choice before tags are
' converted. The category button opens a popup holding a category browse panel, and
' IncludeCategory stores the chosen CategoryID, shows its name and enables Convert. Convert and
' Cancel set DialogResult and close the window, and the caller then reads the public CategoryID
' and KeepTags fields. OnSourceInitialized changes the native window so the title bar carries no
' icon and uses a dialog frame.
Imports System.Windows
Imports System.Windows.Controls
Imports QuabeLix.Database

Partial Public Class ConvertTagsDialog
    Inherits Window

#Region "Win32 Helper Functions"

    ''' <summary>
    ''' Win32 message and style values used by OnSourceInitialized to change the native window.
    ''' </summary>
    Private Const WM_SETICON As UInteger = &H80
    Private Const GWL_STYLE As Integer = (-16)
    Private Const GWL_EXSTYLE As Integer = (-20)
    Private Const WS_SYSMENU As UInteger = &H80000
    Private Const WS_EX_DLGMODALFRAME As UInteger = &H1

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
    Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As UInteger
    End Function
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowLong")> _
    Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As UInteger) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Remove the icon from our title bar. 
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnSourceInitialized(ByVal e As System.EventArgs)
        ' The native handle exists only once the HwndSource has been created, so this work runs
        ' here rather than in the constructor.
        Dim wih As New System.Windows.Interop.WindowInteropHelper(Me)
        Dim hwnd As IntPtr = wih.Handle
        SetWindowLong(hwnd, GWL_STYLE, GetWindowLong(hwnd, GWL_STYLE))

        ' To declutter the title bar we remove the icon
        SendMessage(hwnd, WM_SETICON, CType(0, IntPtr), IntPtr.Zero)
        ' The next line removes the big icon (on the taskbar/in flip3d).  
        SendMessage(hwnd, WM_SETICON, CType(1, IntPtr), IntPtr.Zero)

        ' To be a proper dialog window it should have no min/max system buttons.
        SetWindowLong(hwnd, GWL_EXSTYLE, GetWindowLong(hwnd, GWL_EXSTYLE) Or WS_EX_DLGMODALFRAME)

        MyBase.OnSourceInitialized(e)
    End Sub

#End Region ' Win32 Helper Functions

    Private Sub ConvertButton_Click()
        ' Setting DialogResult requires the window to have been opened with ShowDialog, whose
        ' return value tells the caller whether to use CategoryID and KeepTags.
        DialogResult = True
        Me.Close()
    End Sub
    Private Sub CancelButton_Click()
        DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Set only by IncludeCategory, so it keeps its default of 0 until the user picks a category.
    ''' </summary>
    Public CategoryID As Integer
    Public KeepTags As Boolean

    Public Sub New()
        InitializeComponent()
        ' KeepTags then follows the checkbox through the Checked and Unchecked handlers.
        KeepTags = False
    End Sub

    Private Sub CategoryButton_Click()
        MyCategoryBrowsePopup.Initialize(False)
        SearchPopup.IsOpen = True
        MyCategoryBrowsePopup.Focus()
    End Sub

    ''' <summary>
    ''' Unchecks the toggle button however the popup closes, so the next click opens it again.
    ''' </summary>
    Private Sub SearchPopup_Closed()
        CategoryButton.IsChecked = False
    End Sub

    Private Sub IncludeCategory(sender As Object, e As RoutedEventArgs)
        SearchPopup.IsOpen = False
        ' Assumes the routed event came from a CategoryBrowsePanel and throws InvalidCastException
        ' if it did not.
        Dim categoryBrowsePanel As CategoryBrowsePanel = CType(e.OriginalSource, CategoryBrowsePanel)
        CategoryID = categoryBrowsePanel.SelectedCategoryID
        ' The selected ID must be a key in Lexicon.Category.Categories, or this lookup fails.
        CategoryLabel.Content = Lexicon.Category.Categories(CategoryID).Name
        ' Once a category is picked, the button is hidden and the label is shown, so the choice is
        ' fixed for this dialog.
        CategoryButton.Visibility = Windows.Visibility.Collapsed
        CategoryLabel.Visibility = Windows.Visibility.Visible
        ConvertButton.IsEnabled = True
    End Sub

    Private Sub KeepTagsCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        KeepTags = True
    End Sub

    Private Sub KeepTagsCheckBox_Unchecked(sender As Object, e As RoutedEventArgs)
        KeepTags = False
    End Sub


End Class
