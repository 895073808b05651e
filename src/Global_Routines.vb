' Helpers for fitting a picture's size to a box, drawing it, and pausing while keeping the window
' responsive.
Option Explicit On
Module Global_Routines

    Public Sub DrawImage(ByRef Wall As System.Drawing.Graphics, ByRef Image As ImageLoader, ByVal ImageRectangle As Rectangle)

        Dim BigRect As Rectangle
        If Image.LoadBitmap Then
            ' A scaled-up picture is drawn one pixel larger and clipped back, so it covers the
            ' target's last row and column.
            If (ImageRectangle.Width > Image.Width) Then
                BigRect.Location = ImageRectangle.Location
                BigRect.Width = ImageRectangle.Width + 1
                BigRect.Height = ImageRectangle.Height + 1
                Wall.SetClip(ImageRectangle)
                Wall.DrawImage(Image.Bitmap, BigRect)
                Wall.ResetClip()
            Else
                Wall.DrawImage(Image.Bitmap, ImageRectangle)
            End If
            Image.UnLoadBitmap()
            System.GC.Collect()
        End If
        Form1.Refresh()
        Application.DoEvents()

        If Form1.Theta.UseCollage Then Sleep(Form1.Theta.ImageDelay)

    End Sub

    Public Function SizeImage(ByVal ScreenSize As Size, ByVal ImageSize As Size, ByVal CanGrow As Boolean) As Size

        Dim XRatio As Single = ScreenSize.Width / ImageSize.Width
        Dim YRatio As Single = ScreenSize.Height / ImageSize.Height
        ' The smaller ratio wins, so the result fits both sides. A 400x300 picture in 1000x600
        ' gets 2.5 and 2.0, giving 800x600, or 400x300 when growth is off.
        If YRatio < XRatio Then XRatio = YRatio
        If (XRatio > 1.0F) And Not CanGrow Then XRatio = 1.0F

        SizeImage.Width = ArithRound(ImageSize.Width * XRatio)
        SizeImage.Height = ArithRound(ImageSize.Height * XRatio)

    End Function

    Public Sub Sleep(ByVal msec As Integer)

        ' The remainder is slept first, then 250 ms steps with DoEvents between them; 600 ms
        ' sleeps 100, then 250 twice.
        Dim SleptTime As Integer = msec Mod 250

        System.Threading.Thread.Sleep(SleptTime)
        Do While SleptTime < msec
            Application.DoEvents()
            System.Threading.Thread.Sleep(250)
            SleptTime += 250
        Loop

    End Sub

    Private Function ArithRound(ByVal X As Double) As Integer

        ArithRound = Fix(X + 0.5 * Math.Sign(X))

    End Function

End Module
