' Holds one category row for binding. The CategoryID, Name and IsActive setters raise
' PropertyChanged with the property's name so bound views refresh, while HasChildren is worked out
' again from shared data on each read.
Imports QuabeLix.Database.Lexicon
Imports System.ComponentModel

Public Class CategoryListItem
    Implements INotifyPropertyChanged

#Region "Class Variables"
    Private _categoryID As Int32
    Private _name As String
    ''' <summary>
    ''' Items start active until IsActive is set otherwise.
    ''' </summary>
    Private _isActive As Boolean = True
#End Region

#Region "Properties"
    Public Property CategoryID() As Int32
        Get
            Return _categoryID
        End Get
        Set(ByVal value As Int32)
            _categoryID = value
            NotifyPropertyChanged("CategoryID")
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property

    ''' <summary>
    ''' IDs -1 and -2 are treated as pseudo-categories that have children when the cookbook or tag
    ''' recipe collection is non-empty; any other ID is looked up in the category table, and no
    ''' change notification is raised for this property.
    ''' </summary>
    Public ReadOnly Property HasChildren() As Boolean
        Get
            If _categoryID = -1 Then
                Return Database.Library.Recipe.CookbookRecipes.Count > 0
            ElseIf _categoryID = -2 Then
                Return Database.Library.Recipe.TagRecipes.Count > 0
            Else
                Return Database.Lexicon.Category.Categories.Item(_categoryID).HasChildren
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
        ' When no handler is attached, VB's RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region


End Class
