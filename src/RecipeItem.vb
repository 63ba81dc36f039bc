Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.ComponentModel
Imports QuabeLix.Database

''' <summary>
''' Row model for one recipe. Most getters read shared lookups on every access, so the view only
''' refreshes when NotifyPropertyChanged is raised with the matching property name.
''' </summary>
Public Class RecipeItem
    Implements INotifyPropertyChanged        ' Add support for INotifyPropertyChanged

#Region " INotifyPropertyChanged Members "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' This is public so callers can refresh a row after outside changes, such as raising
    ''' "FavoriteVisibility" after the favourites set changes.
    ''' </summary>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region

#Region " Constructor "

    Public Sub New(recipeID As Integer)
        _recipeID = recipeID
    End Sub

#End Region

#Region " Private properties "

    Private _name As String = Nothing
    Private _recipeID As Integer

#End Region

#Region " Public properties "

    ''' <summary>
    ''' Gets the recipe ID
    ''' </summary>
    Public Property RecipeID() As Integer
        Get
            Return _recipeID
        End Get
        Set(value As Integer)
            ' Changing the ID raises no notification, so bound views keep their old values.
            _recipeID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the recipe name
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            ' Search cache, if name is not initialized
            If _name IsNot Nothing Then Return _name
            Return Library.Recipe.RecipeNames(_recipeID)
        End Get
    End Property

    ''' <summary>
    ''' Gets Visibility for the Favorite icon, depending on if the recipe is tagged as favorite
    ''' </summary>
    Public ReadOnly Property FavoriteVisibility() As Visibility
        Get
            ' If recipe is favorite, set favorite icon
            If Not Library.Recipe.FavoriteIDs.Contains(_recipeID) Then
                ' Collapsed, unlike Hidden, leaves no empty space where the icon would be.
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets Visibility for the Try Soon icon, depending on if the recipe is tagged as try soon
    ''' </summary>
    Public ReadOnly Property TrySoonVisibility() As Visibility
        Get
            If Not Library.Recipe.TrySoonIDs.Contains(_recipeID) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets Visibility for the Prepared icon, depending on if the recipe is tagged as prepared
    ''' </summary>
    Public ReadOnly Property PreparedVisibility() As Visibility
        Get
            If Not Library.Recipe.PreparedIDs.Contains(_recipeID) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets category list for the recipe
    ''' </summary>
    Public ReadOnly Property Categories() As String
        Get
            ' Get categories
            Dim cats As String = My.Application.GetCategoryString(_recipeID)
            ' An empty string gives the placeholder text. Nothing would throw on Length.
            Return If(cats.Length > 0, cats, "(no categories)")
        End Get
    End Property

    ''' <summary>
    ''' Gets whether or not the recipe has a photo
    ''' </summary>
    Public ReadOnly Property HasPhoto() As Boolean
        Get
            ' Only the presence of the key counts. An entry with a count of zero still reports a
            ' photo.
            Return Library.Recipe.RecipePhotoCount.ContainsKey(_recipeID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the file path of the thumbnail photo for the recipe
    ''' </summary>
    Public ReadOnly Property PhotoPath() As String
        Get
            ' Show thumbnail
            Return IO.Path.Combine(My.Application.LibraryFolderPath, "Thumbnails", CStr(_recipeID) & ".jpg")
        End Get
    End Property

    ''' <summary>
    ''' Gets the recipe thumbnail as an image object
    ''' </summary>
    Public ReadOnly Property Photo() As BitmapImage
        Get
            If Not HasPhoto Then Return Nothing
            Try
                ' OnLoad is required here because the stream is closed when the Using block ends.
                ' The image must already be fully decoded by then.
                Using fStream As New FileStream(PhotoPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                    Dim bi As New BitmapImage()
                    'Initialize the image with the Uri to the thumbnail image
                    bi.BeginInit()
                    bi.CacheOption = BitmapCacheOption.OnLoad
                    bi.StreamSource = fStream
                    bi.EndInit()
                    Return bi
                End Using
            Catch ex As Exception
                ' Any failure, such as a missing, locked or corrupt file, gives Nothing, so the
                ' row shows no thumbnail instead of throwing.
                Return Nothing
            End Try
        End Get
    End Property

#End Region

End Class
