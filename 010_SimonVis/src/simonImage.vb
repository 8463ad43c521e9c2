Imports System.IO
Imports SiMon_Classes

''' <summary>
''' Shows an image of the cache (clsBilder whose Bez or Orgname is ImageName): the file the image
''' synchronisation wrote to the cache's image folder, or else its binary. TargetDataKonfig binds
''' the control to a data point (DataContext), as for the other simon controls.
''' </summary>
Public Class simonImage
    Inherits SimonControlBase

    Private ReadOnly _Image As New Image With {.Stretch = Stretch.Uniform}

    ''' <summary>
    ''' Changing ImageName reloads the picture at once through ImageNameChanged.
    ''' </summary>
    Public Shared ReadOnly ImageNameProperty As DependencyProperty = DependencyProperty.Register("ImageName", GetType(String), GetType(simonImage),
        New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf ImageNameChanged))

    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfig", GetType(String), GetType(simonImage),
        New FrameworkPropertyMetadata(""))

    Public Sub New()
        Content = _Image
        ' ImageName may be set before CacheInstance is there, when LoadImage returns early;
        ' loading again on Loaded covers that.
        AddHandler Loaded, Sub() LoadImage()
    End Sub

    Public Property ImageName As String
        Get
            Return CStr(GetValue(ImageNameProperty))
        End Get
        Set(value As String)
            SetValue(ImageNameProperty, value)
        End Set
    End Property

    Public Property TargetDataKonfig As String
        Get
            Return CStr(GetValue(TargetDataKonfigProperty))
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub ImageNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, simonImage).LoadImage()
    End Sub

    Private Sub LoadImage()
        Try
            If CacheInstance Is Nothing OrElse String.IsNullOrEmpty(ImageName) Then Return
            ' Case-insensitive match on either Bez or Orgname; with several matches the first in
            ' CachedImages wins.
            Dim bild As clsBilder = CacheInstance.CachedImages.FirstOrDefault(Function(b) String.Equals(b.Bez, ImageName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(b.Orgname, ImageName, StringComparison.OrdinalIgnoreCase))
            If bild Is Nothing Then Return
            Dim bitmap As New BitmapImage
            bitmap.BeginInit()
            ' OnLoad reads the whole file or stream during EndInit, so the file is not held open
            ' and the memory stream is not needed afterwards.
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            Dim filePath = Path.Combine(CacheInstance.ImagePath, bild.dateiname)
            ' The file in ImagePath is preferred; the stored binary is used only when no such file
            ' exists.
            If File.Exists(filePath) Then
                bitmap.UriSource = New Uri(filePath)
            ElseIf bild.Binary IsNot Nothing AndAlso bild.Binary.Length > 0 Then
                bitmap.StreamSource = New MemoryStream(bild.Binary)
            Else
                ' With neither file nor binary, EndInit is skipped and the image shown before
                ' stays.
                Return
            End If
            bitmap.EndInit()
            _Image.Source = bitmap
        Catch ex As Exception
            ' A bad file or unreadable binary is logged and leaves the current image in place.
            Logging.LogError(ex)
        End Try
    End Sub
End Class
