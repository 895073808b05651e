Option Explicit On
Partial Public Class Collage2D
    Inherits Collage

    Private Max2DPercent As Integer
    Private Min2DPercent As Integer
    Private RandomArray() As Integer
    Private SmallGapSize As Integer
    Private Tile2DDirection As Integer
    Private CanGrow As Boolean
    Private MaximumAxisCoef As Single
    Private CurrImage As ImageLoader
    Private XCornerLeft As Boolean
    Private YCornerTop As Boolean
    Private MaxFirstImageSize As Size
    Private TempSize As Size
    Private TempPoint As Point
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
        RandomArray = RandomArray
        SmallGapSize = Form1.Theta.SmallGapLimit
        Tile2DDirection = Form1.Theta.TileDirectionEnum
        CanGrow = Form1.Theta.UseBigImgs
        RemainingArea = DisplayArea
        CurrImage = FirstImage
        CollageFinished = False
        InnerLoopBusy = False
        TileDirection = Tile2DDirection

    End Sub

End Class
