Option Strict On
Option Explicit On

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The screen saver arguments: /s runs the saver, /p (a preview in a host window) ends at
        ''' once, and /c, /c:NNN or no argument show the settings.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Dim FirstArg As String = ""
            If CommandLineArgs.Count > 0 Then FirstArg = CommandLineArgs(0).ToLower
            If FirstArg.StartsWith("/s") Then
                Me.MainForm = Global.velletec.Form1
            ElseIf FirstArg.StartsWith("/p") Then
                End
            Else
                Me.MainForm = Global.velletec.OptionsForm
            End If
        End Sub

    End Class

End Namespace
