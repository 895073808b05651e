' Lays pictures side by side in one strip across a rectangle, drawing one slot per AddToCollage
' call. The first call plans the whole row: it decides how many pictures fit and centres the row.
' Each later call places the next planned picture. A picture that leaves a gap of at least
' SmallGapSize across the strip hands its slot to a nested Collage1D, which is advanced once per
' call until it finishes; only then does the outer strip move on. StartNewCollage must run first.
Option Explicit On
Public Class Collage1D
    Inherits Collage

    Private SmallGapSize As Integer
    Private CanGrow As Boolean
    Private CollageFull As Boolean
    Private CollageImages As New System.Collections.ObjectModel.Collection(Of ImageLoader)
    Private CollageImageCount As Integer
    Private ExtraImage As ImageLoader
    Private FirstImageReSize As Size
    Private CollageEmpty As Size
    Private ImageRectangle As Rectangle
    Private Counter As Integer
    Private FirstLoop As Boolean
    Private DirectionPositive As Boolean
    Private InnerCollage As Collage1D
    Private CurrentModeX As Boolean

    ''' <summary>
    ''' Only stores the settings and the first picture and clears the busy flags; the layout is
    ''' worked out on the first AddToCollage call.
    ''' </summary>
    Public Sub StartNewCollage(ByRef EmptyWall As System.Drawing.Graphics, ByVal DisplayArea As Rectangle, ByRef FirstImage As ImageLoader)

        Me.EmptyWall = EmptyWall
        Me.DisplayArea = DisplayArea
        SmallGapSize = Form1.Theta.SmallGapLimit
        CanGrow = Form1.Theta.UseBigImgs
        ExtraImage = FirstImage
        CollageFinished = False
        InnerLoopBusy = False
        InnerCollageBusy = False

    End Sub

    Public Overrides Sub AddToCollage()

        If CollageFinished Then Exit Sub

        If Not InnerLoopBusy Then
            CollageFull = False
            CollageImages = New System.Collections.ObjectModel.Collection(Of ImageLoader)
            ' Fitting the first picture with growth allowed shows which side it fills. For a
            ' 1000x600 area and an 800x600 picture the ratios are 1.25 and 1.0, so it becomes
            ' 800x600, reaches the full height, and the strip runs along X.
            FirstImageReSize = SizeImage(DisplayArea.Size, ExtraImage.Size, True)
            CollageEmpty = DisplayArea.Size
            FirstLoop = True
            DirectionPositive = (Selector.Next(2) = 0)
            ' Adds images until the space left along the strip is below SmallGapSize or no picture
            ' is left. There is always at least one image.
            Do
                If FirstLoop Then
                    FirstLoop = False
                Else
                    ExtraImage = Form1.Theta.GetOneRandomImage()
                    ' With no picture left to be had, the strip keeps the images it has.
                    If IsNothing(ExtraImage) Then Exit Do
                End If
                CollageImages.Add(ExtraImage)
                If FirstImageReSize.Height = DisplayArea.Height Then
                    ImageRectangle.Size = SizeImage(New Size(CollageEmpty.Width, DisplayArea.Height), ExtraImage.Size, CanGrow)
                    CollageEmpty.Width -= ImageRectangle.Width
                    If CollageEmpty.Width < SmallGapSize Then CollageFull = True
                Else
                    ImageRectangle.Size = SizeImage(New Size(DisplayArea.Width, CollageEmpty.Height), ExtraImage.Size, CanGrow)
                    CollageEmpty.Height -= ImageRectangle.Height
                    If CollageEmpty.Height < SmallGapSize Then CollageFull = True
                End If
            Loop Until CollageFull

            ImageRectangle.Height = 0
            ImageRectangle.Width = 0
            ImageRectangle.Location = DisplayArea.Location
            If FirstImageReSize.Height = DisplayArea.Height Then
                CurrentModeX = True
                If DirectionPositive Then
                    ' Half of the unused length goes before the row to centre it. With a 1000 wide
                    ' area and 50 left over, drawing starts at X+25 and moves right, or starts at
                    ' X+975 and moves left.
                    ImageRectangle.X += CollageEmpty.Width \ 2
                Else
                    ImageRectangle.X += DisplayArea.Width - CollageEmpty.Width \ 2
                End If
                ' From here CollageEmpty holds the length not yet drawn, counting down from the
                ' full length as slots are placed.
                CollageEmpty.Width = DisplayArea.Width
                CollageImageCount = CollageImages.Count
            Else
                CurrentModeX = False
                If DirectionPositive Then
                    ImageRectangle.Y += CollageEmpty.Height \ 2
                Else
                    ImageRectangle.Y += DisplayArea.Height - CollageEmpty.Height \ 2
                End If
                CollageEmpty.Height = DisplayArea.Height
                CollageImageCount = CollageImages.Count
            End If
            Counter = 1
            InnerLoopBusy = True
        End If

        If Not InnerCollageBusy Then
            If CurrentModeX Then
                ExtraImage = CollageImages(0)
                ImageRectangle.Width = CollageEmpty.Width
                ImageRectangle.Height = DisplayArea.Height
                ' The next picture is refitted into the free length and the full height;
                ' CollageEmpty.Height becomes the gap it leaves across the strip.
                FirstImageReSize = SizeImage(ImageRectangle.Size, ExtraImage.Size, CanGrow)
                CollageEmpty.Height = DisplayArea.Height - FirstImageReSize.Height
                ' The slot, as wide as the fitted picture and as tall as the strip, becomes a
                ' nested strip starting with this picture. The picture fits the slot's width but
                ' not its height, so the nested strip runs down the slot.
                If CollageEmpty.Height >= SmallGapSize Then
                    If IsNothing(InnerCollage) Then InnerCollage = New Collage1D
                    ImageRectangle.Width = FirstImageReSize.Width
                    ' Moving forward, the slot starts at X and X advances afterwards; moving
                    ' backward, X first steps back by the slot width so the slot ends where the
                    ' previous one began.
                    If DirectionPositive Then
                        InnerCollage.StartNewCollage(EmptyWall, ImageRectangle, ExtraImage)
                        ImageRectangle.X += ImageRectangle.Width
                    Else
                        ImageRectangle.X -= ImageRectangle.Width
                        InnerCollage.StartNewCollage(EmptyWall, ImageRectangle, ExtraImage)
                    End If
                    InnerCollageBusy = True
                Else
                    ImageRectangle.Size = FirstImageReSize
                    ' A smaller gap is split evenly above and below the picture, and Y is reset
                    ' afterwards for the next slot.
                    If CollageEmpty.Height > 0 Then ImageRectangle.Y += CollageEmpty.Height \ 2
                    If DirectionPositive Then
                        DrawImage(EmptyWall, ExtraImage, ImageRectangle)
                        ImageRectangle.X += ImageRectangle.Width
                    Else
                        ImageRectangle.X -= ImageRectangle.Width
                        DrawImage(EmptyWall, ExtraImage, ImageRectangle)
                    End If
                    ImageRectangle.Y = DisplayArea.Y
                End If
            Else
                ExtraImage = CollageImages(0)
                ImageRectangle.Height = CollageEmpty.Height
                ImageRectangle.Width = DisplayArea.Width
                FirstImageReSize = SizeImage(ImageRectangle.Size, ExtraImage.Size, CanGrow)
                CollageEmpty.Width = DisplayArea.Width - FirstImageReSize.Width
                If CollageEmpty.Width >= SmallGapSize Then
                    If IsNothing(InnerCollage) Then InnerCollage = New Collage1D
                    ImageRectangle.Height = FirstImageReSize.Height
                    If DirectionPositive Then
                        InnerCollage.StartNewCollage(EmptyWall, ImageRectangle, ExtraImage)
                        ImageRectangle.Y += ImageRectangle.Height
                    Else
                        ImageRectangle.Y -= ImageRectangle.Height
                        InnerCollage.StartNewCollage(EmptyWall, ImageRectangle, ExtraImage)
                    End If
                    InnerCollageBusy = True
                Else
                    ImageRectangle.Size = FirstImageReSize
                    If CollageEmpty.Width > 0 Then ImageRectangle.X += CollageEmpty.Width \ 2
                    If DirectionPositive Then
                        DrawImage(EmptyWall, ExtraImage, ImageRectangle)
                        ImageRectangle.Y += ImageRectangle.Height
                    Else
                        ImageRectangle.Y -= ImageRectangle.Height
                        DrawImage(EmptyWall, ExtraImage, ImageRectangle)
                    End If
                    ImageRectangle.X = DisplayArea.X
                End If
            End If
        End If

        ' A nested strip is advanced in the same call that starts it and then once per call;
        ' dropping it when finished lets the next slot build a fresh one.
        If InnerCollageBusy Then
            InnerCollage.AddToCollage()
            If InnerCollage.IsFinished Then
                InnerCollage = Nothing
                InnerCollageBusy = False
            End If
        End If

        If Not InnerCollageBusy Then
            If CurrentModeX Then
                ' ImageRectangle still holds the finished slot's size, so its length is taken off
                ' the free length.
                CollageEmpty.Width -= ImageRectangle.Width
                CollageImages.RemoveAt(0)
            Else
                CollageEmpty.Height -= ImageRectangle.Height
                CollageImages.RemoveAt(0)
            End If
            ' Counter starts at 1, so with three planned pictures the collage finishes on the call
            ' that completes the third slot.
            If Counter = CollageImageCount AndAlso InnerLoopBusy Then CollageFinished = True
            Counter += 1
        End If

    End Sub

End Class
