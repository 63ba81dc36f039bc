' Holds one cookbook entry for binding. It raises PropertyChanged when Cookbook or IsActive is set
' and offers CookbookName as the display form of the cookbook string.
Imports System.ComponentModel

Public Class CookbookListItem
    Implements INotifyPropertyChanged

#Region "Class Variables"
    Private _cookbook As String
    ''' <summary>
    ''' Entries start active.
    ''' </summary>
    Private _isActive As Boolean = True
#End Region

#Region "Properties"
    Public Property Cookbook() As String
        Get
            Return _cookbook
        End Get
        Set(ByVal value As String)
            _cookbook = value
            NotifyPropertyChanged("Cookbook")
        End Set
    End Property

    Public ReadOnly Property CookbookName() As String
        Get
            ' VB string equality treats Nothing as equal to "", so both an empty cookbook and one
            ' never set display as "(none)".
            If _cookbook = "" Then
                Return "(none)"
            Else
                Return _cookbook
            End If
        End Get
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
            NotifyPropertyChanged("IsActive")
        End Set
    End Property

#End Region

#Region "Events"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region

End Class
