''' <summary>
''' The saver's walls, drawn by Form1's timer through Image_Routines as the program joins them.
''' </summary>
Public Class WallTests
    Inherits ProgramFolderTest

    ''' <summary>
    ''' Alpha 255 makes the ARGB value negative, and the ini stores exactly that signed number.
    ''' </summary>
    Private ReadOnly Navy As Color = Color.FromArgb(255, 0, 0, 128)

    <Fact>
    Public Sub SaverShowsOnePictureFittedOnTheBackgroundColour()
        WriteIni("Enlarge = yes", "Color = " & Navy.ToArgb)
        WritePicture("wall.png", Color.Red, 640, 480)

        Dim Wall = ShowWall()

        Dim Saver = Global.velletec.My.MyProject.Forms.Form1
        ' The window's client area must cover the primary screen exactly, with no border and on
        ' top of other windows.
        Assert.Equal(Screen.PrimaryScreen.Bounds, New Rectangle(Saver.Location, Saver.ClientSize))
        Assert.True(Saver.TopMost)
        Assert.Equal(FormBorderStyle.None, Saver.FormBorderStyle)
        Dim Boxes = ColourBoxes(Wall)
        ' The enlarged picture's edges are blended with the background, so its box is a little smaller.
        Dim Fitted = velletec.Global_Routines.SizeImage(Wall.Size, New Size(640, 480), True)
        ' The red box may be up to 4 pixels narrower or shorter than the fitted size, because of
        ' the blended edges.
        Assert.InRange(Boxes(Color.Red.ToArgb).Width, Fitted.Width - 4, Fitted.Width)
        Assert.InRange(Boxes(Color.Red.ToArgb).Height, Fitted.Height - 4, Fitted.Height)
        ' The background colour stays visible beside the fitted picture whenever the screen's
        ' aspect differs from 4:3.
        Assert.True(Boxes.ContainsKey(Navy.ToArgb))
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub FileThatIsNoPictureIsRefusedWithoutAnErrorBox()
        ' WritePicture creates the folder and registers it for cleanup. Overwriting the file then
        ' leaves a .png name with text content.
        File.WriteAllText(WritePicture("broken.png", Color.Red, 20, 20), "no picture in here")

        ' ShowWall returns after its 60-second deadline even if no wall is ever drawn, so this
        ' test only requires that no error box appeared.
        ShowWall()

        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub LibraryCountsEachFolderAndLeavesOutIgnoredOnes()
        WriteIni("IgnoreName = skipme")
        WritePicture("top.png", Color.Red, 20, 20)
        WritePicture("one/a.png", Color.Red, 20, 20)
        WritePicture("two/b.png", Color.Red, 20, 20)
        WritePicture("two/c.bmp", Color.Red, 20, 20)
        WritePicture("skipme/d.png", Color.Red, 20, 20)

        Dim Theta As New velletec.Image_Routines
        ' The expected Count of 4 is 1 in the program folder, 1 in one and 2 in two. The .bmp
        ' counts like the .png files, and skipme is left out entirely.
        Theta.UpdateFolders(False)

        Assert.Equal(4, Theta.Count)
        Assert.Equal("1", File.ReadAllText(Path.Combine(ProgramFolder, "imgcount.txt")))
        Assert.Equal("1", File.ReadAllText(Path.Combine(ProgramFolder, "one", "imgcount.txt")))
        Assert.Equal("2", File.ReadAllText(Path.Combine(ProgramFolder, "two", "imgcount.txt")))
        Assert.False(File.Exists(Path.Combine(ProgramFolder, "skipme", "imgcount.txt")))
    End Sub

    <Fact>
    Public Sub StaleCounterFileIsCorrectedWhenAWallPicksFromItsFolder()
        WritePicture("stale/a.png", Color.Red, 20, 20)
        WritePicture("stale/b.png", Color.Lime, 20, 20)
        ' The counter file claims 5 pictures while the folder holds 2. Showing a wall must rewrite
        ' it to 2 and bring the library total down to match.
        File.WriteAllText(Path.Combine(ProgramFolder, "stale", "imgcount.txt"), "5")

        Dim Boxes = ColourBoxes(ShowWall())

        Assert.Equal("2", File.ReadAllText(Path.Combine(ProgramFolder, "stale", "imgcount.txt")))
        Assert.Equal(2, Global.velletec.My.MyProject.Forms.Form1.Theta.Count)
        ' Either picture may be the one picked, so the test accepts either colour.
        Assert.True(Boxes.ContainsKey(Color.Red.ToArgb) Or Boxes.ContainsKey(Color.Lime.ToArgb))
    End Sub

    <Fact>
    Public Sub LoaderReadsSizeDrawsIntoItsRectangleAndNonPicturesArePassedOver()
        ' A bmp comes first in the folder, so the wall's only picture keeps its index when the png
        ' files join the library after it.
        WritePicture("loader/red.bmp", Color.Red, 40, 30)
        Dim Saver = Global.velletec.My.MyProject.Forms.Form1
        Dim Wall = ShowWall()
        WritePicture("loader/green.png", Color.Lime, 40, 30)
        Dim BrokenPath = Path.Combine(ProgramFolder, "loader", "broken.png")
        File.WriteAllText(BrokenPath, "no picture in here")
        ' UpdateFolders(True) takes in the green picture and the text file added after the first
        ' wall.
        Saver.Theta.UpdateFolders(True)

        ' The red picture is already shown and the broken file is passed over, so the test expects
        ' the green picture here and Nothing on the next call.
        Dim Green = Saver.Theta.GetOneRandomImage()
        Dim Canvas As New Bitmap(100, 80)
        Using Painter = Graphics.FromImage(Canvas)
            ' The target rectangle is exactly the picture's 40x30 size, so drawing needs no
            ' scaling, and the green box must equal the rectangle pixel for pixel.
            velletec.Global_Routines.DrawImage(Painter, Green, New Rectangle(10, 20, 40, 30))
        End Using

        Assert.True(ColourBoxes(Wall).ContainsKey(Color.Red.ToArgb))
        Assert.Equal(velletec.ImageLoader.ImageType.xNone, New velletec.ImageLoader(BrokenPath).Type)
        Assert.Equal(New Size(40, 30), Green.Size)
        Assert.Equal(New Rectangle(10, 20, 40, 30), ColourBoxes(Canvas)(Color.Lime.ToArgb))
        Assert.Null(Saver.Theta.GetOneRandomImage())
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub CollageWallShowsSeveralPictures(ByVal CollageMode As Integer)
        WriteIni("Collage = yes", "CollageMode = " & CollageMode, "ImgDelay = 50")
        ' Enough pictures that a random pick seldom hits one that is already on the wall.
        Dim Palette = Colours(40)
        For i = 0 To Palette.Length - 1
            WritePicture("many/p" & i & ".png", Palette(i), 160, 100)
        Next

        Dim Boxes = ColourBoxes(ShowWall())

        ' At least 3 of the 40 colours must show. Duplicate picks are allowed, so the test does
        ' not require more.
        Assert.InRange(Palette.Count(Function(Colour) Boxes.ContainsKey(Colour.ToArgb)), 3, 40)
        Assert.Empty(Dialogs)
    End Sub

    <Theory>
    <InlineData(velletec.TileDirectionEnums.Short)>
    <InlineData(velletec.TileDirectionEnums.Long)>
    Public Sub Collage2DStripLiesAlongTheNamedSideAndStaysInsideItsArea(ByVal Direction As velletec.TileDirectionEnums)
        ' Setting Min2DSize and Max2DSize both to 50 fixes the strip size. Ignoring the folder
        ' apart keeps the first tile's picture out of the library.
        WriteIni("IgnoreName = apart", "SpanBigImgs = yes", "Min2DSize = 50", "Max2DSize = 50", "SmallGaps = 100", "2DDirection = " & CInt(Direction))
        Dim Palette = Colours(20)
        For i = 1 To Palette.Length - 1
            WritePicture("many/p" & i & ".png", Palette(i), 160, 100)
        Next
        ' The first tile's picture lies outside the library, so no later pick repeats it.
        Dim FirstPath = WritePicture("apart/first.png", Palette(0), 160, 100)
        ShowWall()
        ' The area is offset inside a larger canvas, leaving 40 to 70 pixels of margin, so
        ' anything drawn outside it stays visible and fails the final check.
        Dim Area As New Rectangle(40, 30, 1000, 600)
        Dim Canvas As New Bitmap(1100, 700)
        Dim Collage As New velletec.Collage2D

        Using Painter = Graphics.FromImage(Canvas)
            Collage.StartNewCollage(Painter, Area, New velletec.ImageLoader(FirstPath))
            Collage.AddToCollage()
            Collage.AddToCollage()
            Dim Boxes = ColourBoxes(Canvas)
            Dim Tile = Boxes(Palette(0).ToArgb)
            ' After two additions exactly one other palette colour must be on the canvas,
            ' otherwise Single throws.
            Dim Strip = Palette.Skip(1).Where(Function(Colour) Boxes.ContainsKey(Colour.ToArgb)).Select(Function(Colour) Boxes(Colour.ToArgb)).Single
            ' Long puts the strip beside the tile within its vertical extent. Short puts it above
            ' or below within its horizontal extent.
            If Direction = velletec.TileDirectionEnums.Long Then
                Assert.True(Strip.Top >= Tile.Top AndAlso Strip.Bottom <= Tile.Bottom AndAlso (Strip.Left >= Tile.Right OrElse Strip.Right <= Tile.Left), Tile.ToString & Strip.ToString)
            Else
                Assert.True(Strip.Left >= Tile.Left AndAlso Strip.Right <= Tile.Right AndAlso (Strip.Top >= Tile.Bottom OrElse Strip.Bottom <= Tile.Top), Tile.ToString & Strip.ToString)
            End If
            ' The 1000-call limit turns a collage that never finishes into a failed assertion
            ' instead of a hung test.
            For Calls = 1 To 1000
                If Collage.IsFinished Then Exit For
                Collage.AddToCollage()
            Next
        End Using

        Assert.True(Collage.IsFinished)
        Dim Drawn = ColourBoxes(Canvas)
        Assert.InRange(Palette.Count(Function(Colour) Drawn.ContainsKey(Colour.ToArgb)), 3, 20)
        ' ARGB 0 is the transparent black of pixels the collage never painted, so it is excluded.
        ' Every other colour's box must lie inside the area.
        Assert.All(Drawn.Where(Function(Box) Box.Key <> 0), Sub(Box) Assert.True(Area.Contains(Box.Value), Box.Value.ToString))
    End Sub

    <Fact>
    Public Sub ForcedCollageFolderIsOnePictureShownAsAGridOfAll()
        WriteIni("Collage = yes", "ImgDelay = 50")
        Dim Palette = Colours(9)
        For i = 0 To 7
            WritePicture("allcollage/p" & i & ".png", Palette(i), 300, 200)
        Next
        WritePicture("nocollage/n.png", Palette(8), 300, 200)

        Dim Boxes = ColourBoxes(ShowWall())

        ' All eight pictures of the allcollage folder must appear together on one wall, while the
        ' picture in nocollage must not.
        Assert.All(Palette.Take(8), Sub(Colour) Assert.True(Boxes.ContainsKey(Colour.ToArgb)))
        Assert.False(Boxes.ContainsKey(Palette(8).ToArgb))
        ' The library counts the whole allcollage folder as one picture and leaves the other
        ' folder out.
        Assert.Equal(1, Global.velletec.My.MyProject.Forms.Form1.Theta.Count)
        Assert.Empty(Dialogs)
    End Sub

    <Fact>
    Public Sub WidePictureIsSpannedFittedAndCentred()
        WriteIni("SpanBigImgs = yes", "Enlarge = yes")
        Dim Monitor = Screen.PrimaryScreen.Bounds
        ' The picture is twice the monitor width and a fifth of that as height. On a 1920x1080
        ' monitor it is 3840x768, which fits to 1920x384.
        WritePicture("wide.png", Color.Red, Monitor.Width * 2, Monitor.Width * 2 \ 5)

        Dim Box = ColourBoxes(ShowWall())(Color.Red.ToArgb)

        Dim Fitted = velletec.Global_Routines.SizeImage(Monitor.Size, New Size(Monitor.Width * 2, Monitor.Width * 2 \ 5), True)
        Assert.InRange(Box.Width, Fitted.Width - 2, Fitted.Width)
        ' Centring puts the top at (1080 - 384) / 2 = 348 in that example, with one pixel of
        ' tolerance for rounding.
        Assert.InRange(Box.Y, (Monitor.Height - Fitted.Height) \ 2, (Monitor.Height - Fitted.Height) \ 2 + 1)
    End Sub

    <Fact>
    Public Sub CollageWithNoPictureToSpareShowsThePictureAlone()
        WriteIni("Collage = yes")
        ' With collage on and a single picture, the wall shows it alone and raises no message.
        WritePicture("alone.png", Color.Red, 100, 80)

        Dim Boxes = ColourBoxes(ShowWall())

        Assert.True(Boxes.ContainsKey(Color.Red.ToArgb))
        Assert.Empty(Dialogs)
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    Public Sub TooFewPicturesForACollageSwitchItOffWithOneMessage(ByVal CollageMode As Integer)
        WriteIni("Collage = yes", "CollageMode = " & CollageMode, "ImgDelay = 50")
        ' Two pictures still raise exactly one message, and the library's collage option is turned
        ' off afterwards.
        WritePicture("few/a.png", Color.Red, 100, 400)
        WritePicture("few/b.png", Color.Lime, 100, 400)

        ShowWall()

        Assert.Equal({"There were not enough images available for the collage option."}, Dialogs)
        Assert.False(Global.velletec.My.MyProject.Forms.Form1.Theta.UseCollage)
    End Sub

End Class
