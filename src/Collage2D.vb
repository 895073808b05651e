Option Explicit On
Partial Public Class Collage2D
    Inherits Collage

    Private Max2DPercent As Integer
    Private Min2DPercent As Integer
    Private SmallGapSize As Integer
    Private Tile2DDirection As Integer
    Private CanGrow As Boolean
    Private MaximumAxisCoef As Single
    Private CurrImage As ImageLoader
    Private XCornerLeft As Boolean
    Private YCornerTop As Boolean
    Private MaxTileSize As Size
    Private TileSize As Size
    Private TileLocation As Point
    Private RectangleToFill As Rectangle
    Private RemainingArea As Rectangle
    Private TileDirection As Integer
    ''' <summary>
    ''' One inner Collage1D is kept for the life of this Collage2D.
    ''' </summary>
    Private InnerCollage As New Collage1D

    ''' <summary>
    ''' Settings are copied from Form1.Theta on each start, so changes apply from the next collage.
    ''' RemainingArea starts as the whole DisplayArea.
    ''' </summary>
    Public Sub StartNewCollage(ByRef EmptyWall As System.Drawing.Graphics, ByVal DisplayArea As Rectangle, ByRef FirstImage As ImageLoader)

        Me.EmptyWall = EmptyWall
        Me.DisplayArea = DisplayArea
        Max2DPercent = Form1.Theta.Max2DSize
        Min2DPercent = Form1.Theta.Min2DSize
        SmallGapSize = Form1.Theta.SmallGapLimit
        Tile2DDirection = Form1.Theta.TileDirectionEnum
        CanGrow = Form1.Theta.UseBigImgs
        RemainingArea = DisplayArea
        CurrImage = FirstImage
        CollageFinished = False
        InnerLoopBusy = False
        TileDirection = Tile2DDirection

    End Sub

    ''' <summary>
    ''' Each call draws at most one tile into a random corner of RemainingArea, or advances the inner
    ''' collage of the strip beside the last tile by one call.
    ''' </summary>
    Public Overrides Sub AddToCollage()

        If CollageFinished Then Exit Sub

        ' While the inner collage is busy, each call advances only the inner collage.
        If InnerCollageBusy Then
            InnerCollage.AddToCollage()
            If InnerCollage.IsFinished Then InnerCollageBusy = False
            Exit Sub
        End If

        ' The collage ends once the area left is too small for another tile.
        If RemainingArea.Width < SmallGapSize Or RemainingArea.Height < SmallGapSize Then
            CollageFinished = True
            Exit Sub
        End If

        ' The first tile is the picture handed to StartNewCollage; later tiles pick a new one.
        If InnerLoopBusy Then CurrImage = Form1.Theta.GetOneRandomImage()
        If IsNothing(CurrImage) Then
            CollageFinished = True
            Exit Sub
        End If
        InnerLoopBusy = True

        ' The tile's box takes the same random share, Min2DPercent to Max2DPercent, of both sides.
        MaximumAxisCoef = (Min2DPercent + Selector.Next(Max2DPercent - Min2DPercent + 1)) / 100.0F
        MaxTileSize.Width = CInt(RemainingArea.Width * MaximumAxisCoef)
        MaxTileSize.Height = CInt(RemainingArea.Height * MaximumAxisCoef)
        TileSize = SizeImage(MaxTileSize, CurrImage.Size, CanGrow)
        XCornerLeft = (Selector.Next(2) = 0)
        YCornerTop = (Selector.Next(2) = 0)
        TileLocation = RemainingArea.Location
        If Not XCornerLeft Then TileLocation.X = RemainingArea.Right - TileSize.Width
        If Not YCornerTop Then TileLocation.Y = RemainingArea.Bottom - TileSize.Height
        DrawImage(EmptyWall, CurrImage, New Rectangle(TileLocation, TileSize))

        ' The rest of RemainingArea is cut into the strip beside the tile, as long as the tile's
        ' side, and a new RemainingArea. Long lays the strip along the longer side of the area,
        ' Short along the shorter one; Random picks one of the two for each tile.
        If Tile2DDirection = TileDirectionEnums.Random Then TileDirection = Selector.Next(2)
        If (RemainingArea.Width >= RemainingArea.Height) = (TileDirection = TileDirectionEnums.Long) Then
            ' The strip runs across the width in the tile's rows; the rest keeps the whole width.
            RectangleToFill = New Rectangle(RemainingArea.X, TileLocation.Y, RemainingArea.Width - TileSize.Width, TileSize.Height)
            If XCornerLeft Then RectangleToFill.X += TileSize.Width
            RemainingArea.Height -= TileSize.Height
            If YCornerTop Then RemainingArea.Y += TileSize.Height
        Else
            ' The strip runs down the height in the tile's columns; the rest keeps the whole height.
            RectangleToFill = New Rectangle(TileLocation.X, RemainingArea.Y, TileSize.Width, RemainingArea.Height - TileSize.Height)
            If YCornerTop Then RectangleToFill.Y += TileSize.Height
            RemainingArea.Width -= TileSize.Width
            If XCornerLeft Then RemainingArea.X += TileSize.Width
        End If

        ' A strip at least SmallGapSize across both ways becomes a 1D collage, advanced from the
        ' next call on.
        If RectangleToFill.Width >= SmallGapSize And RectangleToFill.Height >= SmallGapSize Then
            CurrImage = Form1.Theta.GetOneRandomImage()
            If IsNothing(CurrImage) Then
                CollageFinished = True
            Else
                InnerCollage.StartNewCollage(EmptyWall, RectangleToFill, CurrImage)
                InnerCollageBusy = True
            End If
        End If

    End Sub

End Class
