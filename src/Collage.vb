' Base for collages that fill a display area with pictures, one AddToCollage call at a time.
Option Explicit On
Public MustInherit Class Collage

    Friend Selector As New Random
    Friend DisplayArea As Rectangle
    Friend EmptyWall As System.Drawing.Graphics
    ''' <summary>
    ''' Starts True, so a collage never started reports finished.
    ''' </summary>
    Friend CollageFinished As Boolean = True
    Friend InnerLoopBusy As Boolean
    Friend InnerCollageBusy As Boolean

    Public MustOverride Sub AddToCollage()

    Public ReadOnly Property IsFinished() As Boolean
        Get
            Return CollageFinished
        End Get
    End Property

End Class
