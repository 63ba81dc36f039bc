' Holds a tag's ID, name and active flag for binding; each setter stores its value, then raises
' PropertyChanged with that property's name so bound views refresh.
Imports System.ComponentModel

Public Class TagListItem
    Implements INotifyPropertyChanged

#Region " Private members "

    Private _tagID As Integer
    Private _name As String
    ''' <summary>
    ''' A new item starts active until IsActive is set to False.
    ''' </summary>
    Private _isActive As Boolean = True

#End Region

#Region " INotifyPropertyChanged Members "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setters pass property names as literal strings, so renaming a property without its string
    ''' leaves bindings stale.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region

#Region " Public properties "

    Public Property TagID() As Integer
        Get
            Return _tagID
        End Get
        Set(value As Integer)
            _tagID = value

            ' Notify change
            NotifyPropertyChanged("TagID")
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value

            ' Notify change
            NotifyPropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' Get or set IsActive
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            ' The event is raised even when the new value equals the old one.
            _isActive = value

            ' Notify change, which will also update the display
            NotifyPropertyChanged("IsActive")
        End Set
    End Property

#End Region

End Class
