''' <summary>
''' The start, run as users run it: the built exe in its own process.
''' </summary>
Public Class StartTests
    Inherits ProgramFolderTest

    Private Function Start(ByVal Argument As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", "velletec.exe " & Argument) With {.WorkingDirectory = ProgramFolder, .UseShellExecute = False})
    End Function

    Private Shared Function Xdotool(ByVal Arguments As String) As Boolean
        Using Tool = Process.Start(New ProcessStartInfo("xdotool", Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Tool.WaitForExit()
            Return Tool.ExitCode = 0
        End Using
    End Function

    Private Shared Function WindowShown(ByVal Title As String) As Boolean
        Dim Deadline = Date.Now.AddSeconds(20)
        Do Until Xdotool("search --onlyvisible --name """ & Title & """")
            If Date.Now > Deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub SaverOpensItsWindowAndEndsOnAKey()
        WritePicture("start.png", Color.Red, 64, 48)
        Using Saver = Start("/S")
            Try
                Assert.True(WindowShown("^Form1$"))
                Threading.Thread.Sleep(500)
                Xdotool("key a")
                Assert.True(Saver.WaitForExit(10000))
            Finally
                If Not Saver.HasExited Then Saver.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PreviewEndsAtOnceWithoutAWindow()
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
                Settings.Kill()
                Settings.WaitForExit()
            End Try
        End Using
    End Sub

End Class
