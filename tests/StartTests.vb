''' <summary>
''' The start, run as users run it: the built exe in its own process.
''' </summary>
Public Class StartTests
    Inherits ProgramFolderTest

    Private Function Start(ByVal Argument As String) As Process
        ' The exe runs under mono with the program folder as its working directory, and it reads
        ' the ini and pictures that this test wrote there.
        Return Process.Start(New ProcessStartInfo("mono", "velletec.exe " & Argument) With {.WorkingDirectory = ProgramFolder, .UseShellExecute = False})
    End Function

    Private Shared Function Xdotool(ByVal Arguments As String) As Boolean
        Using Tool = Process.Start(New ProcessStartInfo("xdotool", Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Tool.WaitForExit()
            ' WindowShown relies on xdotool search exiting non-zero while no visible window
            ' matches the name.
            Return Tool.ExitCode = 0
        End Using
    End Function

    ''' <summary>
    ''' The title is matched as a regular expression, hence the ^ and $ anchors. The search is
    ''' retried every 200 ms for up to 20 seconds.
    ''' </summary>
    Private Shared Function WindowShown(ByVal Title As String) As Boolean
        Dim Deadline = Date.Now.AddSeconds(20)
        Do Until Xdotool("search --onlyvisible --name """ & Title & """")
            If Date.Now > Deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Private Sub SaverEndsOnAKeyAfter(ByVal Milliseconds As Integer)
        Using Saver = Start("/S")
            Try
                Assert.True(WindowShown("^Form1$"))
                Threading.Thread.Sleep(Milliseconds)
                ' The key goes to the focused window. The saver must then exit within 10 seconds,
                ' and Finally kills it if an assertion failed so no process outlives the test.
                Xdotool("key a")
                Assert.True(Saver.WaitForExit(10000))
            Finally
                If Not Saver.HasExited Then Saver.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SaverOpensItsWindowAndEndsOnAKey()
        WritePicture("start.png", Color.Red, 64, 48)
        SaverEndsOnAKeyAfter(500)
    End Sub

    <Fact>
    Public Sub SpanModeZeroOnTwoMonitorsGoesOnWhenOnlyAWidePictureIsLeft()
        WriteIni("SpanBigImgs = yes", "SpanMode = 0", "Interval = 1")
        WritePicture("narrow.png", Color.Red, 300, 300)
        WritePicture("wide.png", Color.Lime, 3000, 300)
        ' An X server of its own with two monitors. About every second wall gives the first monitor
        ' the narrow picture and leaves only the wide one, which SpanMode 0 refuses, for the second.
        Dim Number = 90
        ' An X server holds /tmp/.X<n>-lock while it runs, so the first display number from 90 up
        ' without that file is free.
        Do While File.Exists("/tmp/.X" & Number & "-lock")
            Number += 1
        Loop
        Dim OwnDisplay = Environment.GetEnvironmentVariable("DISPLAY")
        ' Two 1024x768 screens joined by Xinerama give one desktop with two monitors side by side.
        Using Server = Process.Start("Xvfb", ":" & Number & " -screen 0 1024x768x24 -screen 1 1024x768x24 +xinerama")
            Try
                ' The loop stops once the server's socket exists, or early if the server died, so
                ' the test cannot hang here.
                Do Until File.Exists("/tmp/.X11-unix/X" & Number) OrElse Server.HasExited
                    Threading.Thread.Sleep(100)
                Loop
                ' The saver is started after this, so it inherits the new DISPLAY from this
                ' process.
                Environment.SetEnvironmentVariable("DISPLAY", ":" & Number)
                ' Eight seconds at Interval 1 gives several walls, so the case with only the wide
                ' picture left is likely to occur.
                SaverEndsOnAKeyAfter(8000)
            Finally
                Environment.SetEnvironmentVariable("DISPLAY", OwnDisplay)
                ' Ended by SIGTERM, so the server removes its lock file.
                Process.Start("kill", CStr(Server.Id)).WaitForExit()
                Server.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PreviewEndsAtOnceWithoutAWindow()
        ' The preview must end within 10 seconds without ever creating the ini.
        Using Preview = Start("/p 1234")
            Assert.True(Preview.WaitForExit(10000))
            Assert.False(File.Exists(IniPath))
        End Using
    End Sub

    <Theory>
    <InlineData("/c:1234")>
    <InlineData("")>
    Public Sub SettingsDialogIsTheOtherStart(ByVal Argument As String)
        Using Settings = Start(Argument)
            Try
                Assert.True(WindowShown("^ThetaWall Screen Saver$"))
            Finally
                ' The dialog never closes by itself, so it is killed once its window is seen.
                Settings.Kill()
                Settings.WaitForExit()
            End Try
        End Using
    End Sub

End Class
