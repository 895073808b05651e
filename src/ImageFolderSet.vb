Option Explicit On
''' <summary>
''' The picture library: an ordered list of folders, each with its picture count and whether that
''' count was confirmed from disk, walked with a cursor.
''' </summary>
Public Class ImageFolderSet

    Private Class ImageFolder
        Public Path As String
        Public ImageCount As Integer
        Public CountConfirmed As Boolean
    End Class

    Private Folders As New List(Of ImageFolder)
    Private Cursor As Integer

    Public Sub Add(ByVal Path As String, ByVal Count As Integer, ByVal Confirmed As Boolean)
        Folders.Add(New ImageFolder With {.Path = Path, .ImageCount = Count, .CountConfirmed = Confirmed})
    End Sub

    ''' <summary>
    ''' Puts the cursor on the folder of exactly this path, if the set holds it.
    ''' </summary>
    Public Function Find(ByVal Path As String) As Boolean
        For idx As Integer = 0 To Folders.Count - 1
            If Folders(idx).Path = Path Then
                Cursor = idx
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub MoveFirst()
        Cursor = 0
    End Sub

    Public Sub MoveNext()
        Cursor += 1
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            EOF = Cursor >= Folders.Count
        End Get
    End Property

    Public ReadOnly Property FolderPath() As String
        Get
            FolderPath = Folders(Cursor).Path
        End Get
    End Property

    Public Property FolderImageCount() As Integer
        Get
            FolderImageCount = Folders(Cursor).ImageCount
        End Get
        Set(ByVal SetValue As Integer)
            Folders(Cursor).ImageCount = SetValue
        End Set
    End Property

    Public Property FolderCountConfirmed() As Boolean
        Get
            FolderCountConfirmed = Folders(Cursor).CountConfirmed
        End Get
        Set(ByVal SetValue As Boolean)
            Folders(Cursor).CountConfirmed = SetValue
        End Set
    End Property

    ''' <summary>
    ''' Summed on every read, so it follows each change of a folder's count.
    ''' </summary>
    Public ReadOnly Property TotalImageCount() As Integer
        Get
            TotalImageCount = Folders.Sum(Function(Folder) Folder.ImageCount)
        End Get
    End Property

    Public ReadOnly Property IsInitialized() As Boolean
        Get
            IsInitialized = Folders.Count > 0
        End Get
    End Property

End Class
