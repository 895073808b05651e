Option Explicit On
''' <summary>
''' One picture file. New reads only its pixel size and format; the pixels are loaded for a draw by
''' LoadBitmap and freed again by UnLoadBitmap. A file that GDI+ cannot open is of type xNone.
''' </summary>
Public Class ImageLoader

    Public Enum ImageType
        xNone
        xBmp
        xGif
        xJpeg
        xPng
        xTiff
    End Enum

    Private ImagePath As String
    Public Bitmap As Bitmap
    Public Width As Integer
    Public Height As Integer
    Public Type As ImageType = ImageType.xNone

    Public Sub New(ByVal Path As String)

        ImagePath = Path
        Try
            Using Picture As Image = Image.FromFile(Path)
                Width = Picture.Width
                Height = Picture.Height
                ' A format outside ImageType, such as an icon, leaves the type at xNone.
                With Picture.RawFormat
                    If .Equals(Imaging.ImageFormat.Bmp) Then Type = ImageType.xBmp
                    If .Equals(Imaging.ImageFormat.Gif) Then Type = ImageType.xGif
                    If .Equals(Imaging.ImageFormat.Jpeg) Then Type = ImageType.xJpeg
                    If .Equals(Imaging.ImageFormat.Png) Then Type = ImageType.xPng
                    If .Equals(Imaging.ImageFormat.Tiff) Then Type = ImageType.xTiff
                End With
            End Using
        Catch ex As Exception
            ' Not a picture that GDI+ can open: the type stays xNone.
        End Try

    End Sub

    Public ReadOnly Property Size() As Size
        Get
            Size = New Size(Width, Height)
        End Get
    End Property

    Public Function LoadBitmap() As Boolean

        Try
            Bitmap = New Bitmap(ImagePath)
            LoadBitmap = True
        Catch ex As Exception
            LoadBitmap = False
        End Try

    End Function

    Public Sub UnLoadBitmap()

        Bitmap.Dispose()
        Bitmap = Nothing

    End Sub

End Class
