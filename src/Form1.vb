' Runs the wallpaper display across FullDisplayRectangle, with a timer whose ticks have Theta
' update the wallpapers until SSRunTime minutes pass. A click, a key press or a large mouse move
' closes the form and ends the program.
Option Explicit On
Public Class Form1

    Public Theta As Image_Routines
    Private MouseCaptured As Boolean = False
    Private MouseLocation As Point
    Private RunBegin As Date = Now
    Dim WithEvents RefreshTimer As New Timer

    Private Sub Form1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        Me.Close()
        End
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Me.Close()
        End
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        OptionsForm.Close()
        OptionsForm.Dispose()

        Theta = New Image_Routines

        Me.DoubleBuffered = True
        Me.Capture = True
        Cursor.Hide()

        If Theta.LoadSuccess Then
            Dim DisplayRectangle As Rectangle = Theta.FullDisplayRectangle

            Me.Location = DisplayRectangle.Location
            Me.ClientSize = DisplayRectangle.Size

            Me.BackgroundImage = New Bitmap(DisplayRectangle.Width, DisplayRectangle.Height)
            Me.BackColor = Theta.WallColor
            RefreshTimer.Interval = 100
            RefreshTimer.Enabled = True
        End If

    End Sub

    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        ' The first move event only records a reference point; a later move more than 10 pixels
        ' away on either axis ends the program.
        If MouseCaptured Then
            If Math.Abs(e.X - MouseLocation.X) > 10 Or Math.Abs(e.Y - MouseLocation.Y) > 10 Then
                Me.Close()
                End
            End If
        Else
            MouseLocation = e.Location
            MouseCaptured = True
        End If

    End Sub

    Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RefreshTimer.Tick

        ' The timer stays off while the update runs, so no tick fires during it and the next
        ' interval counts from its end.
        RefreshTimer.Enabled = False
        Theta.UpdateWallpapers(Nothing)

        ' Past SSRunTime minutes the timer stays off and the background is replaced by a blank
        ' bitmap.
        If DateDiff(DateInterval.Minute, RunBegin, Now) < Theta.SSRunTime Then
            RefreshTimer.Interval = Theta.Interval * 1000
            RefreshTimer.Enabled = True
        Else
            Me.BackgroundImage = New Bitmap(Me.BackgroundImage.Width, Me.BackgroundImage.Height)
        End If

    End Sub

End Class
