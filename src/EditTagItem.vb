' Holds one tag row with an ID, a name and a count, and raises PropertyChanged on each property
' set so that bound views refresh. The constructor also creates an empty integer set, MergeTagIDs.
Imports System.ComponentModel

Public Class EditTagItem
    Implements INotifyPropertyChanged

    Private _tagID As Integer
    Public Property TagID() As Integer
        Get
            Return Me._tagID
        End Get
        Set(value As Integer)
            Me._tagID = value
            ' The event is raised even when the new value equals the old one.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TagID"))
        End Set
    End Property

    Private _name As String
    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(value As String)
            Me._name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    Private _count As Integer
    Public Property Count() As Integer
        Get
            Return Me._count
        End Get
        Set(value As Integer)
            Me._count = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Count"))
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public MergeTagIDs As HashSet(Of Integer)

    Public Sub New(ByVal tagID As Integer, ByVal name As String, ByVal count As Integer)
        ' The constructor writes the backing fields directly, so no PropertyChanged events fire
        ' during construction.
        Me._tagID = tagID
        Me._name = name
        Me._count = count
        ' Starts empty, and no code in this class adds to it.
        Me.MergeTagIDs = New HashSet(Of Integer)
    End Sub

End Class
