Option Strict On
Option Explicit On 
Option Infer Off
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

''' <summary>
''' Converter used when binding a URI in XAML with an Image object
''' It is fast because the Image object created here uses CacheOption.OnLoad
''' which does not require the file to remain open in order to render the image
''' </summary>
Public Class ImageCacheConverter
    Implements IValueConverter

    ''' <summary>
    ''' Convert the URI to an Image object
    ''' </summary>
    ''' <param name="value">photo path</param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' New Uri needs an absolute path or URI. A relative path throws UriFormatException, and
        ' Nothing throws ArgumentNullException.
        Dim photoPath As String = CStr(value)

        Dim bi As New BitmapImage()
        'Initialize the image with the Uri to the thumbnail image
        bi.BeginInit()
        ' OnLoad decodes the whole file during EndInit and then releases it, so the file can be
        ' replaced or deleted while the image is shown. It must be set before EndInit.
        bi.CacheOption = BitmapCacheOption.OnLoad
        bi.UriSource = New Uri(photoPath)
        bi.EndInit()

        Return bi

    End Function

    ''' <summary>
    ''' Not used, but is an inherent part of the IValueConverter interface
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' This converter supports only one-way bindings. A two-way binding would throw here.
        Throw New NotImplementedException
    End Function
End Class
