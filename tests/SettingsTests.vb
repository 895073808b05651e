''' <summary>
''' The settings: the ini as Image_Routines reads it, and the settings dialog (OptionsForm).
''' </summary>
Public Class SettingsTests
    Inherits ProgramFolderTest

    ''' <summary>
    ''' Alpha 255 sets the top bit, so Navy.ToArgb is a negative number, and the ini carries that
    ''' signed value after "Color = ". Colours are compared through ToArgb, so only the four
    ''' channels have to match, not how the Color was made.
    ''' </summary>
    Private ReadOnly Navy As Color = Color.FromArgb(255, 0, 0, 128)

    ''' <summary>
    ''' Reading the default instance gives a new OptionsForm once the previous one is disposed, or
    ''' after Dispose has set it to Nothing, so a second call after OK gets a fresh dialog that
    ''' reads the ini again.
    ''' </summary>
    Private Function ShowSettings() As velletec.OptionsForm
        Dim Settings = Global.velletec.My.MyProject.Forms.OptionsForm
        Settings.Show()
        Return Settings
    End Function

    <Fact>
    Public Sub MissingIniIsCreatedAndValuesOutOfRangeFallBackToDefaults()
        ' Dispose deleted the ini after the previous test, so constructing Image_Routines here
        ' must create one holding only the section header.
        Dim Fresh As New velletec.Image_Routines
        Assert.Equal("[pref]" & vbCrLf, File.ReadAllText(IniPath))
        Assert.Equal(4, Fresh.Interval)
        Assert.False(Fresh.UseCollage)

        ' One ini mixes values that are kept with values that are rejected. RunTime 20 and
        ' SmartAspect = no are kept. Interval 0 falls back to 4, Color 255 to black and the
        ' eleven-character IgnoreName to no name. The unrecognised Enlarge value reads as on.
        WriteIni("Interval = 0", "RunTime = 20", "Color = 255", "SmartAspect = no", "Enlarge = maybe", "IgnoreName = toolongname", "Collage = yes")
        Dim Read As New velletec.Image_Routines

        Assert.Equal(4, Read.Interval)
        Assert.Equal(20, Read.SSRunTime)
        Assert.Equal(Color.Black.ToArgb, Read.WallColor.ToArgb)
        Assert.False(Read.UseAspect)
        Assert.True(Read.UseResize)
        Assert.Null(Read.IgnoreFolders)
        Assert.True(Read.UseCollage)
    End Sub

    <Fact>
    Public Sub SizeImageFitsKeepingTheAspectAndGrowsOnlyWhenAllowed()
        ' The picture is scaled by the smaller of the two ratios. For 800x600 on 1920x1080 the
        ' ratios are 2.4 and 1.8, so it grows to 1440x1080. Without the enlarge flag it stays
        ' 800x600. A 3840x1080 picture is halved to 1920x540 even with the flag off, because
        ' shrinking is always allowed.
        Assert.Equal(New Size(1440, 1080), velletec.Global_Routines.SizeImage(New Size(1920, 1080), New Size(800, 600), True))
        Assert.Equal(New Size(800, 600), velletec.Global_Routines.SizeImage(New Size(1920, 1080), New Size(800, 600), False))
        Assert.Equal(New Size(1920, 540), velletec.Global_Routines.SizeImage(New Size(1920, 1080), New Size(3840, 1080), False))
    End Sub

    <Fact>
    Public Sub DialogShowsTheIniAndOkSavesItAndRebuildsFolderCounts()
        ' Every value differs from the defaults, so the dialog can only show them if it read them
        ' from the ini. CollageMode 1, 2DDirection 0 and SpanMode 1 map to the 2D, short-side and
        ' shrink options.
        WriteIni("Interval = 7", "RunTime = 30", "SmallGaps = 200", "Max2DSize = 80", "Min2DSize = 20", "Collage = yes",
                 "CollageMode = 1", "2DDirection = 0", "SpanMode = 1", "IgnoreName = skip", "Color = " & Navy.ToArgb)
        ' A picture folder must exist so that rebuilding the counts on OK has somewhere to write
        ' an imgcount.txt.
        WritePicture("shown/a.png", Color.Red, 20, 20)
        Dim Settings = ShowSettings()

        Assert.Equal({"7", "30", "200", "80", "20", "skip"}, {Settings.IntervalBox.Text, Settings.SSRunTime.Text, Settings.GapSizeBox.Text, Settings.Max2DSize.Text, Settings.Min2DSize.Text, Settings.IgnoreName.Text})
        Assert.True(Settings.CollageOption.Checked And Settings.Collage2Option.Checked And Settings.ShortSideOption.Checked And Settings.SpanModeShrink.Checked)
        Assert.Equal(Navy.ToArgb, Settings.ColorPanel.BackColor.ToArgb)
        Assert.Equal(New Size(16, 16), Settings.Icon.Size)

        Settings.IntervalBox.Text = "9"
        Settings.IgnoreName.Text = "other"
        Settings.Collage1Option.Checked = True
        Settings.LongSideOption.Checked = True
        Settings.SpanModeDiscard.Checked = True
        ' The test expects slider value 25 to be saved as ImgDelay = 50.
        Settings.SpeedBar.Value = 25
        Settings.OKButton.PerformClick()

        Assert.True(Settings.IsDisposed)
        Assert.Empty(Dialogs)
        Dim Saved = File.ReadAllText(IniPath)
        ' Once every CRLF is removed, no LF may remain, so every line break in the saved file is
        ' CRLF.
        Assert.DoesNotContain(vbLf, Saved.Replace(vbCrLf, ""))
        Dim Lines = Saved.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' The saved ini may hold more lines than these; each expected line only has to appear
        ' among them.
        Assert.Subset(Lines.ToHashSet, {"Interval = 9", "IgnoreName = other", "SpanMode = 0", "CollageMode = 0", "2DDirection = 1", "ImgDelay = 50"}.ToHashSet)
        Assert.True(File.Exists(Path.Combine(ProgramFolder, "shown", "imgcount.txt")))

        Dim Reopened = ShowSettings()
        Assert.True(Reopened.Collage1Option.Checked And Reopened.LongSideOption.Checked And Reopened.SpanModeDiscard.Checked)
        Assert.Equal("9", Reopened.IntervalBox.Text)
    End Sub

    <Theory>
    <InlineData("IntervalBox", "31", 0)>
    <InlineData("SSRunTime", "0", 2)>
    <InlineData("GapSizeBox", "99", 1)>
    <InlineData("Max2DSize", "101", 1)>
    <InlineData("Min2DSize", "x", 1)>
    <InlineData("Min2DSize", "90", 1)>
    <InlineData("IgnoreName", "ninechars", 0)>
    Public Sub OkRefusesABadFieldWithAMessageOnItsTab(ByVal Field As String, ByVal Value As String, ByVal Tab As Integer)
        Dim Settings = ShowSettings()
        ' WriteIni is not called here, so this read works only because showing the dialog left an
        ' ini on disk.
        Dim Before = File.ReadAllText(IniPath)
        ' The dialog starts on tab 3, which is none of the expected tabs, so a refusal is seen to
        ' move it to the offending field's tab.
        Settings.TabControl1.SelectedIndex = 3
        ' Controls.Find searches nested containers, and Single fails the test unless exactly one
        ' control has the name.
        Settings.Controls.Find(Field, True).Single.Text = Value

        Settings.OKButton.PerformClick()

        Assert.Single(Dialogs)
        Assert.Equal(Tab, Settings.TabControl1.SelectedIndex)
        Assert.False(Settings.IsDisposed)
        Assert.Equal(Before, File.ReadAllText(IniPath))
    End Sub

    <Fact>
    Public Sub CancelClosesWithoutSaving()
        WriteIni("Interval = 7")
        Dim Settings = ShowSettings()
        Settings.IntervalBox.Text = "9"

        Settings.CloseButton.PerformClick()

        Assert.True(Settings.IsDisposed)
        ' The file must match byte for byte what WriteIni produced, so Cancel did not rewrite it
        ' even with the same content.
        Assert.Equal("[pref]" & vbCrLf & "Interval = 7" & vbCrLf, File.ReadAllText(IniPath))
    End Sub

    <Fact>
    Public Sub ColourPanelOpensADialogCheckBoxesEnableTheirGroupsAndAboutShowsTheAssembly()
        Dim Settings = ShowSettings()

        ' Control.OnClick is protected and a panel has no PerformClick, so the click is raised by
        ' reflection. The colour dialog is modal, so the watcher records it and closes it.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Settings.ColorPanel, {EventArgs.Empty})
        Assert.Single(Dialogs)

        Settings.CollageOption.Checked = True
        Settings.Collage2Option.Checked = True
        Assert.True(Settings.CollageGroup.Enabled And Settings.GapSizeBox.Enabled And Settings.The2DOptions.Enabled)
        Settings.Collage1Option.Checked = True
        Assert.False(Settings.The2DOptions.Enabled)
        Settings.CollageOption.Checked = False
        Assert.False(Settings.CollageGroup.Enabled Or Settings.GapSizeBox.Enabled)
        Settings.SpanOption.Checked = False
        Assert.False(Settings.SpanModeGroup.Enabled)
        Settings.SpanOption.Checked = True
        Assert.True(Settings.SpanModeGroup.Enabled)

        ' The About tab describes the running program's assembly, here the test exe.
        Dim Program = Assembly.GetEntryAssembly
        Assert.Equal(Program.GetCustomAttribute(Of AssemblyProductAttribute).Product, Settings.LabelProductName.Text)
        Assert.Equal("Version " & Program.GetName.Version.ToString, Settings.LabelVersion.Text)
        Assert.Equal(Program.GetCustomAttribute(Of AssemblyCompanyAttribute).Company, Settings.LabelCompanyName.Text)
    End Sub

End Class
