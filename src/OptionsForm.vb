' Edits the settings held by an Image_Routines object in a tabbed dialog. Load creates that
' object, copies its values into the controls and sets which groups are enabled, and the check-box
' handlers keep those enabled states in step as the user clicks. OK runs SaveSettings, which
' checks every numeric box, writes the values back to Theta, rebuilds the folder list when needed
' and saves the ini file. The form closes only when that returns True, while Close leaves without
' writing anything back.
Option Explicit On
Option Strict On

Public Class OptionsForm
    Private Sub OKButton_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) _
                               Handles OKButton.Click
        ' Save settings and close form.
        If SaveSettings() Then
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' Returns True only after every check passes and the ini file is written. The function's own
    ''' return variable first holds False, for the validation exits, then flags whether the folder
    ''' list must be rebuilt, and is finally set to True.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        ' Any runtime error, such as CInt overflowing on a very long number like 99999999999,
        ' jumps to SaveFailed and the function returns False.
        On Error GoTo SaveFailed
        SaveSettings = False
        Dim NewSmallGap As Integer
        Dim newinterval As Integer
        Dim newruntime As Integer
        newinterval = CInt(Val(IntervalBox.Text))
        newruntime = CInt(Val(SSRunTime.Text))
        NewSmallGap = CInt(Val(GapSizeBox.Text))
        Dim newMax2dsize, newmin2dsize As Integer
        newMax2dsize = CInt(Val(Max2DSize.Text))
        newmin2dsize = CInt(Val(Min2DSize.Text))
        Dim NewIgnoreFolders As String
        NewIgnoreFolders = Trim(IgnoreName.Text)

        ' Validate settings; direct user to proper tab for errors.
        If (newinterval < Theta.IntervalMin) Or _
           (newinterval > Theta.IntervalMax) Or _
           (CStr(newinterval) <> Trim(IntervalBox.Text)) Then
            ' Tab 0 holds the interval and ignore-folder fields, tab 1 the collage and tile sizes,
            ' and tab 2 the run time.
            TabControl1.SelectTab(0)
            MsgBox("'Switch Walls Every' must be a number between " & _
                   Theta.IntervalMin.ToString & " and " & _
                   Theta.IntervalMax.ToString)
            Exit Function
        End If

        If (newruntime < Theta.RunTimeMin) Or _
           (newruntime > Theta.RunTimeMax) Or _
           (CStr(newruntime) <> Trim(SSRunTime.Text)) Then
            TabControl1.SelectTab(2)
            MsgBox("'Run for' must be a number between " & _
                   Theta.RunTimeMin.ToString & " and " & _
                   Theta.RunTimeMax.ToString)
            Exit Function
        End If

        If (NewSmallGap < Theta.GapMin) Or _
           (NewSmallGap > Theta.GapMax) Or _
           (CStr(NewSmallGap) <> Trim(GapSizeBox.Text)) Then
            TabControl1.SelectTab(1)
            MsgBox("'Collage Areas' must be a number between " & _
                   Theta.GapMin.ToString & " and " & _
                   Theta.GapMax.ToString)
            Exit Function
        End If

        If (newMax2dsize < Theta.Collage2DSizeMin) Or _
           (newMax2dsize > Theta.Collage2DSizeMax) Or _
           (CStr(newMax2dsize) <> Trim(Max2DSize.Text)) Then
            TabControl1.SelectTab(1)
            MsgBox("'Max Tile Size' must be a number between " & _
                   Theta.Collage2DSizeMin.ToString & " and " & _
                   Theta.Collage2DSizeMax.ToString)
            Exit Function
        End If

        If (newmin2dsize < Theta.Collage2DSizeMin) Or _
           (newmin2dsize > Theta.Collage2DSizeMax) Or _
           (CStr(newmin2dsize) <> Trim(Min2DSize.Text)) Then
            TabControl1.SelectTab(1)
            MsgBox("'Min Tile Size' must be a number between " & _
                   Theta.Collage2DSizeMin.ToString & " and " & _
                   Theta.Collage2DSizeMax.ToString)
            Exit Function
        End If

        ' Equal sizes pass, so min and max may match even though the message says "less than".
        If (newmin2dsize > newMax2dsize) Then
            TabControl1.SelectTab(1)
            MsgBox("'Min Tile Size' must be less than 'Max Tile Size'.")
            Exit Function
        End If

        ' Only the length is limited. For example, with a limit of 200, a 205-character entry
        ' reports "5 characters too long".
        If Len(NewIgnoreFolders) > Theta.IgnoreMax Then
            TabControl1.SelectTab(0)
            MsgBox("'Ignore Folders' value was " & _
                   CStr(Len(NewIgnoreFolders) - Theta.IgnoreMax) & _
                   " characters too long.")
            Exit Function

        End If

        ' Update files folders list if required.
        If (NewIgnoreFolders <> Theta.IgnoreFolders) Or _
           (CollageOption.Checked <> Theta.UseCollage) Then
            SaveSettings = True
        End If

        ' Save all values.
        Theta.Interval = newinterval
        Theta.SSRunTime = newruntime
        ' Maps the 0 to 25 slider inversely onto the delay range, so higher slider values give
        ' shorter delays. For example, with a range of 1000 to 6000 and the slider at 20, the
        ' delay is 1000 + 5 * 5000 / 25 = 2000.
        Theta.ImageDelay = CInt(Theta.ImgDelayMin + _
                                (25 - SpeedBar.Value) * _
                                (Theta.ImgDelayMax - _
                                 Theta.ImgDelayMin) / 25)
        Theta.WallColor = ColorPanel.BackColor
        Theta.SmallGapLimit = NewSmallGap
        Theta.Max2DSize = newMax2dsize
        Theta.Min2DSize = newmin2dsize
        Theta.IgnoreFolders = NewIgnoreFolders
        Theta.UseAspect = AspectOption.Checked
        Theta.UseBigImgs = SpanOption.Checked
        Theta.UseCollage = CollageOption.Checked
        Theta.UseResize = EnlargeOption.Checked
        ' Each radio group is read as a whole. Any state other than the first button maps to the
        ' remaining enum value, so Random is the fallback for tile direction.
        If SpanModeDiscard.Checked Then
            Theta.SpanModeEnum = SpanModeEnums.Discard
        Else
            Theta.SpanModeEnum = SpanModeEnums.Shrink
        End If
        If Collage1Option.Checked Then
            Theta.CollageModeEnum = CollageModeEnums.Mode1D
        Else
            Theta.CollageModeEnum = CollageModeEnums.Mode2D
        End If
        If ShortSideOption.Checked Then
            Theta.TileDirectionEnum = TileDirectionEnums.Short
        ElseIf LongSideOption.Checked Then
            Theta.TileDirectionEnum = TileDirectionEnums.Long
        Else
            Theta.TileDirectionEnum = TileDirectionEnums.Random
        End If

        ' The folder list is rebuilt after all new values are stored, so UpdateFolders sees the
        ' new ignore list and collage flag.
        If SaveSettings Then
            Theta.UpdateFolders(False)
        End If

        Theta.SaveIniFile()

        ' Reached only when every check passed, whether or not the folder list was rebuilt.
        SaveSettings = True

        Exit Function
SaveFailed:
        ' Shows the error number, a blank line and the description, with the error source as the
        ' title.
        MsgBox("Error #" & Format(Err.Number, "") & ControlChars.NewLine & ControlChars.NewLine & _
               Err.Description, , Err.Source)

        Return False

    End Function

    ''' <summary>
    ''' Created in OptionsForm_Load. Every other method reads it, so Load must run before OK or any
    ''' handler uses it.
    ''' </summary>
    Private Theta As Image_Routines

    Private Sub CloseButton_Click(ByVal sender As System.Object, _
                                  ByVal e As System.EventArgs) _
                                  Handles CloseButton.Click
        ' Close form.
        Me.Close()

    End Sub

    Private Sub OptionsForm_Load(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) _
                                 Handles MyBase.Load
        ' Close main form; we now know an ini file exists.
        Form1.Close()
        Form1.Dispose()
        Theta = New velletec.Image_Routines

        ' Set up values.
        Icon = My.Resources.theta3

        IntervalBox.Text = CStr(Theta.Interval)
        SSRunTime.Text = CStr(Theta.SSRunTime)
        ' This is the inverse of the mapping in SaveSettings, using integer division. With the
        ' range 1000 to 6000, a delay of 2000 gives 25 - 5000 \ 5000... that is, 25 - (1000 * 25)
        ' \ 5000 = 20. A delay between steps is truncated, so saving can change the stored delay.
        SpeedBar.Value = 25 - (Theta.ImageDelay - Theta.ImgDelayMin) * _
                               25 \ (Theta.ImgDelayMax - Theta.ImgDelayMin)
        ColorPanel.BackColor = Theta.WallColor
        GapSizeBox.Text = CStr(Theta.SmallGapLimit)
        IgnoreName.Text = Theta.IgnoreFolders
        Max2DSize.Text = CStr(Theta.Max2DSize)
        Min2DSize.Text = CStr(Theta.Min2DSize)
        AspectOption.Checked = Theta.UseAspect
        SpanOption.Checked = Theta.UseBigImgs
        CollageOption.Checked = Theta.UseCollage
        Collage1Option.Checked = (Theta.CollageModeEnum = velletec.CollageModeEnums.Mode1D)
        Collage2Option.Checked = (Theta.CollageModeEnum = velletec.CollageModeEnums.Mode2D)
        ShortSideOption.Checked = (Theta.TileDirectionEnum = velletec.TileDirectionEnums.Short)
        LongSideOption.Checked = (Theta.TileDirectionEnum = velletec.TileDirectionEnums.Long)
        RandomSideOption.Checked = (Theta.TileDirectionEnum = velletec.TileDirectionEnums.Random)
        EnlargeOption.Checked = Theta.UseResize
        SpanModeShrink.Checked = (Theta.SpanModeEnum = velletec.SpanModeEnums.Shrink)
        SpanModeDiscard.Checked = (Theta.SpanModeEnum = velletec.SpanModeEnums.Discard)
        ' These enabled states must match the handlers below. Setting the check boxes above may
        ' already have fired those handlers.
        GapSizeBox.Enabled = CollageOption.Checked
        CollageGroup.Enabled = CollageOption.Checked
        SpanModeGroup.Enabled = Theta.UseBigImgs
        The2DOptions.Enabled = Collage2Option.Checked And Collage2Option.Enabled

        ' Set about tab text.
        With My.Application.Info
            Me.LabelProductName.Text = .ProductName
            Me.LabelVersion.Text = String.Format("Version {0}", _
                                            .Version.ToString)
            Me.LabelCopyright.Text = .Copyright
            Me.LabelCompanyName.Text = .CompanyName
            Me.TextBoxDescription.Text = .Description
        End With

    End Sub


    ''' <summary>
    ''' Unchecking raises CollageOption's CheckedChanged handler, which disables the gap box and
    ''' collage group.
    ''' </summary>
    Public Sub DisableCollageOption()
        'used when a new installation is detected
        'but a profile is loaded
        CollageOption.Checked = False

    End Sub

    Private Sub CollageOption_CheckStateChanged(ByVal sender As System.Object, _
                                                ByVal e As System.EventArgs) _
                                                Handles CollageOption.CheckedChanged
        ' The gap box and collage group are enabled only when the collage box is both checked and
        ' itself enabled.
        GapSizeBox.Enabled = CollageOption.Checked And CollageOption.Enabled
        CollageGroup.Enabled = CollageOption.Checked And CollageOption.Enabled
        The2DOptions.Enabled = Collage2Option.Checked And Collage2Option.Enabled
    End Sub

    Private Sub EnlargeOption_CheckStateChanged(ByVal sender As System.Object, _
                                                ByVal e As System.EventArgs) _
                                                Handles EnlargeOption.CheckedChanged

    End Sub
    Private Sub SpanOption_CheckStateChanged(ByVal sender As System.Object, _
                                             ByVal e As System.EventArgs) _
                                             Handles SpanOption.CheckedChanged
        ' The span mode choice applies only while large images are allowed.
        SpanModeGroup.Enabled = SpanOption.Checked
    End Sub


    Private Sub ColorPanel_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) _
                                 Handles ColorPanel.Click
        ' Select new color.
        If ColorDialog1.ShowDialog() = DialogResult.OK Then
            ' The panel's colour is stored as the wall colour only when SaveSettings succeeds.
            ColorPanel.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub Collage2Option_CheckedChanged(ByVal sender As System.Object, _
                                       ByVal e As System.EventArgs) _
                                       Handles Collage2Option.CheckedChanged
        'toggle 2D options
        The2DOptions.Enabled = Collage2Option.Checked
    End Sub

    Private Sub DisableOption_CheckedChanged(ByVal sender As System.Object, _
                                       ByVal e As System.EventArgs) _
                                       Handles DisableOption.CheckedChanged
        ' The interval box is editable only while this box is checked. SaveSettings still
        ' validates the interval either way.
        IntervalBox.Enabled = DisableOption.Checked
    End Sub

    ''' <summary>
    ''' Hands the address to the shell, which opens it in the default handler.
    ''' </summary>
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("http://www.thetawall-maker.example/")
    End Sub

End Class
