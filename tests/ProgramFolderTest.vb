<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests. The program folder is the test exe's folder: a test writes the ini and its
''' pictures there, and everything it wrote is removed again after it. Every modal window that opens
''' meanwhile (a message box, the colour dialog) is recorded in Dialogs and closed.
''' </summary>
Public MustInherit Class ProgramFolderTest
    Implements IDisposable

    Protected ReadOnly ProgramFolder As String = Application.StartupPath
    Protected ReadOnly IniPath As String = Path.Combine(Application.StartupPath, "thetawallss.ini")
    Protected ReadOnly Dialogs As New List(Of String)
    Private WallTimer As Timer
    Private ReadOnly Watcher As New Timer With {.Interval = 100}
    Private ReadOnly Written As New List(Of String)

    Protected Sub New()
        AddHandler Watcher.Tick, AddressOf CloseDialogs
        Watcher.Start()
    End Sub

    Private Sub CloseDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList
            If Dialog.Modal Then
                ' Mono's message box keeps its text in this field.
                Dim TextField = Dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dialogs.Add(If(TextField Is Nothing, Dialog.Text, CStr(TextField.GetValue(Dialog))))
                Dialog.Close()
            End If
        Next
    End Sub

    Protected Sub WriteIni(ByVal ParamArray Lines() As String)
        File.WriteAllText(IniPath, "[pref]" & vbCrLf & String.Join(vbCrLf, Lines) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes a one-colour picture at a path below the program folder, with / between folders.
    ''' </summary>
    Protected Function WritePicture(ByVal RelativePath As String, ByVal Colour As Color, ByVal Width As Integer, ByVal Height As Integer) As String
        Dim FullPath = Path.Combine(ProgramFolder, RelativePath)
        Written.Add(Path.Combine(ProgramFolder, RelativePath.Split("/"c)(0)))
        Directory.CreateDirectory(Path.GetDirectoryName(FullPath))
        Using Picture As New Bitmap(Width, Height)
            Using Painter = Graphics.FromImage(Picture)
                Painter.Clear(Colour)
            End Using
            Picture.Save(FullPath, If(FullPath.EndsWith(".bmp"), Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png))
        End Using
        Return FullPath
    End Function

    ''' <summary>
    ''' Count distinct opaque colours, each far enough from the others and from black.
    ''' </summary>
    Protected Shared Function Colours(ByVal Count As Integer) As Color()
        Return Enumerable.Range(0, Count).Select(Function(i) Color.FromArgb(255, 20 + i * 3, 240 - i * 2, 60 + (i * 53) Mod 190)).ToArray
    End Function

    ''' <summary>
    ''' Shows the saver's window as the start does (its Load creates Theta and starts the timer) and
    ''' pumps messages until the timer has drawn the first wall, then stops the timer and returns the
    ''' wall.
    ''' </summary>
    Protected Function ShowWall() As Bitmap
        Dim Saver = Global.velletec.My.MyProject.Forms.Form1
        Saver.Show()
        WallTimer = CType(GetType(velletec.Form1).GetField("_RefreshTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Saver), Timer)
        Dim Deadline = Date.Now.AddSeconds(60)
        Do While WallTimer.Interval = 100 AndAlso Date.Now < Deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        WallTimer.Stop()
        Return CType(Saver.BackgroundImage, Bitmap)
    End Function

    ''' <summary>
    ''' The bounding box of each exact colour (ARGB) of a picture.
    ''' </summary>
    Protected Shared Function ColourBoxes(ByVal Picture As Bitmap) As Dictionary(Of Integer, Rectangle)
        Dim Data = Picture.LockBits(New Rectangle(Point.Empty, Picture.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
        Dim Pixels(Picture.Width * Picture.Height - 1) As Integer
        Runtime.InteropServices.Marshal.Copy(Data.Scan0, Pixels, 0, Pixels.Length)
        Picture.UnlockBits(Data)
        Dim Boxes As New Dictionary(Of Integer, Rectangle)
        Dim Box As Rectangle
        For Y = 0 To Picture.Height - 1
            For X = 0 To Picture.Width - 1
                Dim Pixel = New Rectangle(X, Y, 1, 1)
                Boxes(Pixels(Y * Picture.Width + X)) = If(Boxes.TryGetValue(Pixels(Y * Picture.Width + X), Box), Rectangle.Union(Box, Pixel), Pixel)
            Next
        Next
        Return Boxes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Watcher.Dispose()
        WallTimer?.Stop()
        Global.velletec.My.MyProject.Forms.Form1 = Nothing
        Global.velletec.My.MyProject.Forms.OptionsForm = Nothing
        File.Delete(IniPath)
        For Each Item In Written.Distinct
            If Directory.Exists(Item) Then Directory.Delete(Item, True) Else File.Delete(Item)
        Next
        For Each Counter In Directory.GetFiles(ProgramFolder, "imgcount.txt", SearchOption.AllDirectories)
            File.Delete(Counter)
        Next
    End Sub

End Class
