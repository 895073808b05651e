Option Explicit On

Public Class Image_Routines

#Region " Public Constants "

    '/// Class for Wallpaper Preference Parameters                \\\
    '||| |  |  I N T E G E R    M I N I M U M S    &    M A X I M U M S  |  |  | |||
    Public IntervalMax As Integer = 30
    Public IntervalMin As Integer = 1
    Public RunTimeMax As Integer = 9999
    Public RunTimeMin As Integer = 1
    Public ImgDelayMax As Integer = 1000
    Public ImgDelayMin As Integer = 50
    Public GapMax As Integer = 500
    Public GapMin As Integer = 100
    Public IgnoreMax As Integer = 8
    Public Collage2DSizeMax As Integer = 100
    Public Collage2DSizeMin As Integer = 10

#End Region

#Region " Private Constants "

    '/// Class for Wallpaper Preference Parameters                \\\
    '///  |  |  E N U M E R A T I O N   M A X I M U M S  |  |  ///
    Private Const SpanModeMax As Integer = 1
    Private Const SpanModeMin As Integer = 0
    ''' <summary>
    ''' As Integer these are -1 and -16777216, the signed range of exactly the colors whose alpha is
    ''' FF. A stored color with lower alpha falls back to black.
    ''' </summary>
    Private Const ColorMax As Integer = &HFFFFFFFF
    Private Const ColorMin As Integer = &HFF000000
    Private Const CollageModeMax As Integer = 1 'first release that uses 0 or 1
    Private Const CollageModeMin As Integer = 0 'first release that uses 0 or 1
    Private Const Tile2DDirectionMax As Integer = 2
    Private Const Tile2DDirectionMin As Integer = 0

    '/// Class for Wallpaper Preference Parameters                        \\\
    '///  |  |  D E F A U L T    V A L U E    C O N S T A N T S  |  |  |  |
    Private Const IntervalDefault As Integer = 4
    Private Const RunTimeDefault As Integer = 15
    Private Const ImgDelayDefault As Integer = 500 'milliseconds
    Private Const GapDefault As Integer = 150
    Private Const SpanModeDefault As Integer = SpanModeEnums.Shrink 'use the large of the two screens
    Private Const ColorDefault As Integer = &HFF000000   'default: black
    Private Const CollageModeDefault As Integer = CollageModeEnums.Mode1D
    Private Const Tile2DDirectionDefault As Integer = TileDirectionEnums.Random
    Private Const Max2DSizeDefault As Integer = 85 '%
    Private Const Min2DSizeDefault As Integer = 25 '%
    Private Const IgnoreDefault As String = Nothing
    Private Const CollageDefault As Boolean = False
    Private Const EnlargeDefault As Boolean = True
    Private Const UseAspectDefault As Boolean = True
    Private Const UseSpanModeDefault As Boolean = True
    Private Const IniFileName As String = "thetawallss.ini"
    Private Const IniTrueValue As String = "yes"
    Private Const IniFalseValue As String = "no"
    Private Const IntervalVar As String = "Interval"
    Private Const RunTimeVar As String = "RunTime"
    Private Const ImgDelayVar As String = "ImgDelay"
    Private Const AspectVar As String = "SmartAspect"
    Private Const CollageVar As String = "Collage"
    Private Const CollageModeVar As String = "CollageMode"
    Private Const Max2DSizeVar As String = "Max2DSize"
    Private Const Min2DSizeVar As String = "Min2DSize"
    Private Const Tile2DDirectionVar As String = "2DDirection"
    Private Const GrowVar As String = "Enlarge"
    Private Const SmallGapVar As String = "SmallGaps"
    Private Const SpanVar As String = "SpanBigImgs"
    Private Const SpanModeVar As String = "SpanMode"
    Private Const BGColorVar As String = "Color"
    Private Const IgnoreVar As String = "IgnoreName"
    Private Const CounterFilename As String = "\imgcount.txt"
    Private Const ForceCollageFolders As String = "allcollage"
    Private Const ForceCollageMaxCount As Integer = 150
    Private Const IgnoreCollageFolders As String = "nocollage"
    ''' <summary>
    ''' A picture must be wider than this ratio, and wider in pixels than the last monitor in
    ''' DisplaysByAspect, to be spanned. 3840x1080 (3.56) qualifies by ratio; 1920x1080 (1.78) does
    ''' not.
    ''' </summary>
    Private Const MinimumDualMonitorAspect As Single = 1.8

#End Region

#Region " Private Global Variables "

    '/// File Type Constants                                          \\\
    Private SupportedFileTypes() As String = { _
        "bmp", _
        "gif", _
        "jpg", _
        "jpeg", _
        "png", _
        "tif", _
        "tiff"}

    '/// Wallpaper Preferences                                        \\\
    '// Retrieve during class inicialization: ReadIniFile()          \\
    Private IniFile As String = Nothing
    Private LoadSuccessful As Boolean = True '/// Read-only property: LoadSuccess

    Private TimerInterval As Integer        '/// Get/Let Property: Interval
    Private RunTime As Integer              '/// Get/Let Property: SSRunTime
    Private ImgDelay As Integer             '/// Get/Let Property: ImageDelay
    Private SmallGapSize As Integer         '/// Get/Let Property: SmallGapLimit
    Private SmartAspect As Boolean          '/// Get/Let Property: UseAspect
    Private Collage As Boolean              '/// Get/Let Property: UseCollage
    Private CollageMode As Integer          '/// set through Options Form
    Private Max2DPercent As Integer         '/// Get/Let Property: Max2DSize
    Private Min2DPercent As Integer         '/// Get/Let Property: Min2DSize
    Private Tile2DDirection As Integer      '/// set through Options Form
    Private CanGrow As Boolean              '/// Get/Let Property: UseResize
    Private CanSpan As Boolean              '/// Get/Let Property: UseBigImgs
    Private SpanMode As Integer             '/// Get/Let Property: SpanModeEnum
    Private BGColor As Color                '/// Get/Let Property: WallColor
    Private IgnoreName As String            '/// Get/Let Property: IgnoreFolders
    '    End Wallpaper preferences

    '/// End CLass for Wallpaper Preference Parameters                 \\\
    '||| |  |  |  |  |  |  |  |  |  |  |  |  |  |  |  |  |  |  |  |  | |||

    '/// Internal Working Values
    Private Selector As New Random
    Private FolderSet As New ImageFolderSet
    ''' <summary>
    ''' An upper bound of -1 makes an empty array: UBound is -1, and the first ReDim Preserve gives
    ''' it one slot.
    ''' </summary>
    Private ImageFiles(-1) As String    '/// Exists for quick drag event access

    '/// Monitor configuration and placement
    Private DisplaysByAspect As Collection '/// Monitors grouped by aspect 
    ''' <summary>
    ''' Holds 1-based image indexes, with 0 in unfilled slots. It stays Nothing until
    ''' UpdateWallpapers sizes it.
    ''' </summary>
    Private NextIndexes() As Integer    '/// Parallel array to monitor array

#End Region

#Region " Public Properties "

    '/// Index into FolderSet                                          \\\
    '||| |  |  |  |  |  R E A D  O N L Y  |  |  |  |  |  |  |  |  ||| 
    Public ReadOnly Property FullDisplayRectangle() As Rectangle
        Get
            ' Computed over all monitors on every call.
            FullDisplayRectangle = FindDisplayRectangle(GetDisplaysByAspect)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = FolderSet.TotalImageCount
        End Get
    End Property

#End Region

#Region " Public Propery Get/Let " 'Get property procedure;Set property procedure

    Public Property IgnoreFolders() As String
        Get
            IgnoreFolders = IgnoreName
        End Get
        Set(ByVal SetValue As String)
            ' Setters record a change only when the value differs. Nothing is written to disk
            ' until SaveIniFile. A name longer than IgnoreMax is used for this run but reads back
            ' as the default.
            If IgnoreName <> SetValue Then
                UpdateIniValue(IgnoreVar, SetValue)
                IgnoreName = SetValue
            End If
        End Set
    End Property

    Public Property Interval() As Integer
        Get
            Interval = TimerInterval
        End Get
        Set(ByVal SetValue As Integer)
            ' No range check here. An interval outside IntervalMin..IntervalMax is used now and
            ' replaced by the default the next time the file is read.
            If TimerInterval <> SetValue Then
                UpdateIniValue(IntervalVar, SetValue.ToString)
                TimerInterval = SetValue
            End If
        End Set
    End Property

    Public Property SSRunTime() As Integer
        Get
            SSRunTime = RunTime
        End Get
        Set(ByVal SetValue As Integer)
            If RunTime <> SetValue Then
                UpdateIniValue(RunTimeVar, SetValue.ToString)
                RunTime = SetValue
            End If
        End Set
    End Property

    Public Property ImageDelay() As Integer
        Get
            ImageDelay = ImgDelay
        End Get
        Set(ByVal SetValue As Integer)
            If ImgDelay <> SetValue Then
                UpdateIniValue(ImgDelayVar, SetValue.ToString)
                ImgDelay = SetValue
            End If
        End Set
    End Property

    Public ReadOnly Property LoadSuccess() As Boolean
        Get
            LoadSuccess = LoadSuccessful
        End Get
    End Property

    Public Property SmallGapLimit() As Integer
        Get
            SmallGapLimit = SmallGapSize
        End Get
        Set(ByVal SetValue As Integer)
            If SmallGapSize <> SetValue Then
                UpdateIniValue(SmallGapVar, SetValue.ToString)
                SmallGapSize = SetValue
            End If
        End Set
    End Property

    Public Property Max2DSize() As Integer
        Get
            Max2DSize = Max2DPercent
        End Get
        Set(ByVal SetValue As Integer)
            If Max2DPercent <> SetValue Then
                UpdateIniValue(Max2DSizeVar, SetValue.ToString)
                Max2DPercent = SetValue
            End If
        End Set
    End Property

    Public Property Min2DSize() As Integer
        Get
            Min2DSize = Min2DPercent
        End Get
        Set(ByVal SetValue As Integer)
            If Min2DPercent <> SetValue Then
                UpdateIniValue(Min2DSizeVar, SetValue.ToString)
                Min2DPercent = SetValue
            End If
        End Set
    End Property

    Public Property WallColor() As Color
        Get
            WallColor = BGColor
        End Get
        Set(ByVal SetValue As Color)
            If BGColor <> SetValue Then
                UpdateIniValue(BGColorVar, SetValue.ToArgb.ToString)
                BGColor = SetValue
            End If
        End Set
    End Property

    Public Property SpanModeEnum() As Integer
        Get
            SpanModeEnum = SpanMode
        End Get
        Set(ByVal SetValue As Integer)
            If SpanModeEnum <> SetValue Then
                UpdateIniValue(SpanModeVar, SetValue.ToString)
                SpanMode = SetValue
            End If
        End Set
    End Property

    Public Property TileDirectionEnum() As Integer
        Get
            TileDirectionEnum = Tile2DDirection
        End Get
        Set(ByVal SetValue As Integer)
            If Tile2DDirection <> SetValue Then
                UpdateIniValue(Tile2DDirectionVar, SetValue.ToString)
                Tile2DDirection = SetValue
            End If
        End Set
    End Property

    Public Property UseAspect() As Boolean
        Get
            UseAspect = SmartAspect
        End Get
        Set(ByVal SetValue As Boolean)
            If SmartAspect <> SetValue Then
                If SetValue Then
                    UpdateIniValue(AspectVar, IniTrueValue)
                Else
                    UpdateIniValue(AspectVar, IniFalseValue)
                End If
                SmartAspect = SetValue
            End If
        End Set
    End Property

    Public Property UseCollage() As Boolean
        Get
            UseCollage = Collage
        End Get
        Set(ByVal SetValue As Boolean)
            If Collage <> SetValue Then
                If SetValue Then
                    UpdateIniValue(CollageVar, IniTrueValue)
                Else
                    UpdateIniValue(CollageVar, IniFalseValue)
                End If
                Collage = SetValue
            End If
        End Set
    End Property

    Public Property CollageModeEnum() As Integer
        Get
            CollageModeEnum = CollageMode
        End Get
        Set(ByVal SetValue As Integer)
            If CollageModeEnum <> SetValue Then
                UpdateIniValue(CollageModeVar, SetValue.ToString)
                CollageMode = SetValue
            End If
        End Set
    End Property

    Public Property UseResize() As Boolean
        Get
            UseResize = CanGrow
        End Get
        Set(ByVal SetValue As Boolean)
            If CanGrow <> SetValue Then
                If SetValue Then
                    UpdateIniValue(GrowVar, IniTrueValue)
                Else
                    UpdateIniValue(GrowVar, IniFalseValue)
                End If
                CanGrow = SetValue
            End If
        End Set
    End Property

    Public Property UseBigImgs() As Boolean
        Get
            UseBigImgs = CanSpan
        End Get
        Set(ByVal SetValue As Boolean)
            If CanSpan <> SetValue Then
                If SetValue Then
                    UpdateIniValue(SpanVar, IniTrueValue)
                Else
                    UpdateIniValue(SpanVar, IniFalseValue)
                End If
                CanSpan = SetValue
            End If
        End Set
    End Property

#End Region

    '/// Load the preferences file, creating it when it is missing
    Public Sub New()
        ' A missing or unreadable file is replaced by a fresh "[pref]" file, so every preference
        ' reads back as its default. If that write also fails, LoadSuccess turns False and
        ' ReadIniFile is skipped, leaving each preference at its type's zero value.
        Try
            IniFile = My.Computer.FileSystem.ReadAllText(Application.StartupPath & "\" & IniFileName)
        Catch ReadEx As Exception
            IniFile = "[pref]" & vbNewLine
            Try
                My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\" & IniFileName, IniFile, False)
            Catch WriteEx As Exception
                LoadSuccessful = False
                MsgBox(ReadEx.Message & vbLf & vbLf & WriteEx.Message, MsgBoxStyle.Critical)
                Exit Sub
            End Try
        End Try

        ReadIniFile()
    End Sub

    Public Sub UpdateWallpapers(ByRef FirstImage As String)
        ' Any runtime error ends here in a message box, including errors raised in routines called
        ' from here such as ForceCollage. The wallpaper keeps whatever was drawn up to that point.
        On Error GoTo UnexpectedError

        Dim NextImage As ImageLoader = Nothing
        Dim SpanImage As Boolean
        Dim MonitorImages As New Collection
        Dim NextDisplay As Screen
        Dim ImgIndex As Integer = 0
        Dim MonitorIdx As Integer
        Dim idx As Integer
        Dim SizeDestination As Rectangle
        Dim ScreenRect As Rectangle
        Dim Collages() As Collage   'each screen has its own collage
        Dim NextCollage As Collage
        Dim WallPaper As Graphics
        Dim SpanArea As Rectangle
        Dim ImageArea As Rectangle
        Dim ForceIndex As Integer
        Dim DoThisOne As Boolean
        Dim FinishAll As Boolean
        Dim FmtStr As String = Nothing
        Dim Rejected As New List(Of Integer)

        SpanImage = False

        '// Refresh library if it is empty
        If FolderSet.TotalImageCount <= 0 Then
            ' The first rescan trusts the counter files. Only when that still yields nothing is
            ' every folder recounted from disk.
            UpdateFolders(False)
        End If

        '// Can forced refresh fix the issue ?
        If FolderSet.TotalImageCount = 0 Then
            UpdateFolders(True)
        End If

        '// Now if there is something to show on the wall ...
        If FolderSet.TotalImageCount > 0 Then

            '// Make sure there is enough images to fill up all the
            '// monitors if we have a folder count to work with
            DisplaysByAspect = GetDisplaysByAspect()
            ' With fewer images than monitors, the loop below that needs a distinct index per
            ' monitor could never finish, so only the primary monitor is used.
            If FolderSet.TotalImageCount < DisplaysByAspect.Count Then
                DisplaysByAspect = New Collection
                DisplaysByAspect.Add(Screen.PrimaryScreen)

            End If

            '// Now that we are sure that each monitor can have a different
            '// picture, let's pick an image for each monitor
            ReDim NextIndexes(DisplaysByAspect.Count - 1)
            ' Both arrays are zero-based while DisplaysByAspect is a 1-based Collection: slot
            ' MonitorIdx belongs to monitor MonitorIdx + 1.
            ReDim ImageFiles(DisplaysByAspect.Count - 1)

            '// Refresh image index array
            If FirstImage <> Nothing Then
                ' Next(0, Count) gives 0..Count - 1, so FirstImage lands on a random monitor slot.
                ForceIndex = Selector.Next(0, DisplaysByAspect.Count)
                DoThisOne = True
            End If

            For MonitorIdx = 0 To DisplaysByAspect.Count - 1
                '// Create an index selector for monitors
                '// so every monitor carries a different 
                Rejected.Clear()
PickImage:
                Do
                    If DoThisOne AndAlso MonitorIdx = ForceIndex Then
                        ' GetImageIndex gives 0 for a path outside the library; the file is still
                        ' shown.
                        NextIndexes(MonitorIdx) = GetImageIndex(FirstImage)
                        ImageFiles(MonitorIdx) = FirstImage
                        DoThisOne = False
                        GoTo GotOne
                    End If

                    ' Indexes are 1-based: with 10 images this yields 1..10, so the 0 that ReDim
                    ' leaves in unfilled slots never matches. The check covers MonitorIdx + 1
                    ' entries, which includes the current slot. Pictures refused for this monitor
                    ' are kept in Rejected, so none of them is picked again for it.
                    ImgIndex = Selector.Next(0, FolderSet.TotalImageCount) + 1

                    '// Pick a random index, but only if we don't have it yet
                    If Not ExistsInArray( _
                        NextIndexes, MonitorIdx + 1, ImgIndex) AndAlso Not Rejected.Contains(ImgIndex) Then '// appending

                        '// Store this index in an array 
                        '// (NextIndexes) parallel to the monitor
                        '// array (DisplaysByAspect). The index 
                        '// stored is the image file index based
                        '// on the image count folder structure
                        NextIndexes(MonitorIdx) = ImgIndex

                        '// Look for image file name, which may
                        '// point to a folder for a forced collage
                        ImageFiles(MonitorIdx) = GetImagePath(ImgIndex)

                        '// Make sure we have a valid file pointer
                        '// because may have moved or have never existed
                        If ImageFiles(MonitorIdx) <> Nothing Then
                            '// if it is an image, we are good to go
                            GoTo GotOne
                        ElseIf FolderSet.TotalImageCount < DisplaysByAspect.Count Then
                            '// Likely we have a folder that disappeared,
                            '// and we could have run out of images, so let's
                            '// just move on without an image, for now
                            Exit Sub

                        End If
                    End If

                Loop While True
                '///////////////////////////////////////
GotOne:
                '// if our ImageFiles array points to a folder,
                '// it is containing image files that are X:Y ratio 
                '// files, so let's generate a full collage
                If (My.Computer.FileSystem.GetFileInfo(ImageFiles(MonitorIdx)).Attributes _
                    And IO.FileAttributes.Directory) = IO.FileAttributes.Directory Then
                    ' A forced-collage folder is queued as its path string. The drawing loop tells
                    ' strings from images by their type.
                    MonitorImages.Add(ImageFiles(MonitorIdx))

                Else
                    '// If not, load the image
                    NextImage = New ImageLoader(ImageFiles(MonitorIdx))
                    '// A file that GDI+ cannot open is refused like a wide picture below
                    If NextImage.Type = ImageLoader.ImageType.xNone Then GoTo Refused

                    '// let's check if the image can be spanned
                    If CanSpan AndAlso _
                        (NextImage.Width / NextImage.Height) > MinimumDualMonitorAspect _
                        AndAlso NextImage.Width > DisplaysByAspect(DisplaysByAspect.Count).Bounds.Width Then
                        ' A wide picture drawn for the first monitor becomes the only picture. The
                        ' arrays shrink to one entry, so GetOneRandomImage appends after it, and
                        ' drawing jumps to the spanned layout. On a later monitor SpanMode 0 sends
                        ' it back for another pick; SpanMode 1 shows it on that monitor alone.
                        ' Once every picture not on an earlier monitor is refused, no wall is drawn
                        ' this time, as when the library runs out above.
                        If MonitorIdx = 0 Then
                            SpanImage = True
                            ReDim Preserve NextIndexes(0) 'chop off all but first index
                            ReDim Preserve ImageFiles(0)
                            MonitorImages.Add(NextImage)  'tell next module to span (make collage)
                            GoTo NoMoreImgs
                        ElseIf SpanMode = SpanModeEnums.Discard Then
Refused:
                            Rejected.Add(ImgIndex)
                            If Rejected.Count < FolderSet.TotalImageCount - MonitorIdx Then GoTo PickImage
                            Exit Sub
                        End If
                    End If

                    'let's double-check if we can reuse an old image
                    'on a window where we may not have image enough yet
                    If SmartAspect And MonitorIdx > 0 Then
                        ' Keeps the queued images ordered from narrowest to widest aspect,
                        ' matching DisplaysByAspect, so narrow pictures go to narrow monitors. The
                        ' new image goes before the first earlier image that is wider, otherwise
                        ' after the last entry. Folder strings are never used as a comparison
                        ' point. MonitorImages holds MonitorIdx entries at this point, so idx stays
                        ' in range.
                        For idx = 1 To MonitorIdx
                            If Not MonitorImages(idx).GetType.Equals(GetType(String)) Then
                                If _
                                    NextImage.Width / NextImage.Height < _
                                    (MonitorImages(idx).Width / MonitorImages(idx).Height) Then
                                    MonitorImages.Add(NextImage, , idx)
                                    Exit For
                                ElseIf idx = MonitorIdx Then
                                    MonitorImages.Add(NextImage, , , idx)
                                End If
                            ElseIf idx = MonitorIdx Then
                                MonitorImages.Add(NextImage, , , idx)
                            End If
                        Next idx
                    Else
                        'If we get here, there there was no image match
                        MonitorImages.Add(NextImage)
                    End If
                End If
            Next MonitorIdx

NoMoreImgs:
            ' ScreenRect is the union of the monitors in use, and its top-left is the background
            ' image's origin, so every screen rectangle is shifted by it. A monitor at X -1280,
            ' left of the primary, makes ScreenRect.X -1280, and the primary draws from X 1280.
            ScreenRect = FindDisplayRectangle(DisplaysByAspect)
            WallPaper = Graphics.FromImage( _
                Form1.BackgroundImage)

            '// We have a single image identified that requires
            '// to be spanned over the screens
            If SpanImage Then

                '// currently only works for two screens. Three and up
                '// makes the top and bottom images display in a similar
                '// narrow strip, instead of a starting over the next screen
                '// at full height
                SpanArea = FindSpanArea()
                With SpanArea
                    .X -= ScreenRect.X
                    .Y -= ScreenRect.Y
                End With

                'Get the destination rectangle
                With ImageArea
                    'Set the default destination location
                    .Location = SpanArea.Location
                    '// Set the default destination aspect ratio
                    .Size = SizeImage( _
                        SpanArea.Size, NextImage.Size, CanGrow)
                    'Center it on the zone
                    .X += (SpanArea.Width - .Width) \ 2
                    .Y += (SpanArea.Height - .Height) \ 2
                    'Paint the picture on the background image
                    DrawImage(WallPaper, NextImage, ImageArea)
                End With


            Else
                '// Set up the collage object array for each monitor on
                '// the system. This object will build collages on the fly. 
                ReDim Collages(DisplaysByAspect.Count - 1)

                '// Otherwise, loop through each monitor and
                '// put an image on each
                For MonitorIdx = 1 To DisplaysByAspect.Count    '1 index array !!!
                    NextDisplay = DisplaysByAspect(MonitorIdx)

                    '//
                    '// Determine the parameters for the sizing & placement area
                    '//
                    '// Get the true zone area information
                    SizeDestination = NextDisplay.Bounds
                    '// Translate the co-ordinates based on the physical
                    '// monitor arrangement.  This ensures that we don't 
                    '// run into problems with free space to the left of the 
                    '// primary monitor
                    With SizeDestination
                        .X -= ScreenRect.X
                        .Y -= ScreenRect.Y
                    End With

                    '// Clear the monitor area before we start
                    Using BGBrush As New SolidBrush(BGColor)
                        WallPaper.FillRectangle(BGBrush, SizeDestination)
                    End Using

                    'Actually draw the next image with scaling, if needed
                    If MonitorImages(MonitorIdx).GetType.Equals(GetType(String)) Then

                        '// Used to force a collage for a single image folder
                        ForceCollage(WallPaper, SizeDestination, CStr(MonitorImages(MonitorIdx)))

                    Else
                        '// Full cycle image shuffle or forced collage (dual monitor image, for example)
                        NextImage = MonitorImages(MonitorIdx)

                        '// For a valid collage, we will need at least twice the image across the range
                        If Collage Then
                            ' Each monitor gets its own collage only when there are more images
                            ' than monitors in use; otherwise its picture is shown alone below.
                            ' Collages(MonitorIdx - 1) is this monitor's 0-based slot.
                            If FolderSet.TotalImageCount > DisplaysByAspect.Count Then
                                If CollageMode = CollageModeEnums.Mode1D Then
                                    Collages(MonitorIdx - 1) = New Collage1D
                                    CType(Collages(MonitorIdx - 1), Collage1D) _
                                        .StartNewCollage(WallPaper, SizeDestination, NextImage)
                                    Collages(MonitorIdx - 1).AddToCollage()
                                Else
                                    Collages(MonitorIdx - 1) = New Collage2D
                                    CType(Collages(MonitorIdx - 1), Collage2D) _
                                        .StartNewCollage(WallPaper, SizeDestination, NextImage)
                                    Collages(MonitorIdx - 1).AddToCollage()
                                End If
                            End If
                            If Collage = False Then
                                Using BGBrush As New SolidBrush(BGColor)
                                    WallPaper.FillRectangle(BGBrush, SizeDestination)
                                End Using
                            End If
                        End If
                        If Collage = False OrElse IsNothing(Collages(MonitorIdx - 1)) Then
                            'Get the destination rectangle
                            With ImageArea
                                'Set the default destination location
                                .Location = SizeDestination.Location
                                '// Set the default destination aspect ratio
                                .Size = SizeImage(SizeDestination.Size, NextImage.Size, CanGrow)
                                'Move it randomly over the zone
                                .X += Selector.Next((SizeDestination.Width - .Width) + 1)
                                ' Next(n + 1) returns 0..n, so the picture may touch either edge.
                                ' A 1920 px zone and a 1600 px picture give X offsets 0..320; Y
                                ' works the same way.
                                .Y += Selector.Next((SizeDestination.Height - .Height) + 1)
                                'Paint the picture on the background image
                                DrawImage(WallPaper, NextImage, ImageArea)
                                ' No pause after the last monitor. The pause is TimerInterval
                                ' times 1000, which is 4000 for the default 4.
                                If MonitorIdx <> DisplaysByAspect.Count Then
                                    'Wait the required speed
                                    Sleep(TimerInterval * 1000)
                                End If
                            End With
                        End If  'Collage vs Standard image
                    End If  'image vs string      
                Next MonitorIdx

                If Collage Then   'add to already started collage

                    Do   'add images until the collage is complete
                        ' Every collage advances once per pass until all of them report
                        ' IsFinished, so the monitors fill in step rather than one after another.
                        FinishAll = True
                        For Each NextCollage In Collages
                            If IsNothing(NextCollage) Then Continue For
                            NextCollage.AddToCollage()
                            FinishAll = FinishAll And NextCollage.IsFinished
                        Next
                    Loop While FinishAll = False

                End If
            End If
        End If

        '// Can get here from either break to exit (below) or from
        '// if conditional for test that there are images to view
        If Not IsNothing(WallPaper) Then WallPaper.Dispose()
Exit Sub
UnexpectedError:
        If Not IsNothing(WallPaper) Then WallPaper.Dispose()
        FmtStr = Err.Source & " Error #" & CStr(Err.Number) & vbNewLine & vbNewLine & Err.Description
        MsgBox(FmtStr, , "ThetaWall")

    End Sub

    Public Function GetOneRandomImage() As ImageLoader
        ' Returns Nothing after 20 tries, duplicate picks included. If collage was on, it is then
        ' switched off and the change recorded. Needs UpdateWallpapers to have run first, since it
        ' extends NextIndexes and reads DisplaysByAspect.
        Dim attempts As Integer = 0
        Dim img As ImageLoader = Nothing
        Dim GetOneImage As Boolean = False
        Dim ImgIndex As Integer
        Dim ImgPath As String = Nothing

        '// Retrieve full path of image file
        Do
            '// Give up after too many attempts
            If attempts >= 20 Then
                If UseCollage Then
                    MsgBox("There were not enough images available for the collage option.")
                    OptionsForm.DisableCollageOption()
                    UseCollage = False
                End If
                GoTo GetOut
            End If

            '// Select a random image for a new screen saver image
            ImgIndex = Selector.Next(FolderSet.TotalImageCount) + 1

            '/// is this image already on the screen ? If yes, let's
            '/// try again
            If Not ExistsInArray( _
                NextIndexes, UBound(NextIndexes) + 1, _
                ImgIndex) Then

                '/// Add it so we know not to use it again during collage finish process
                ReDim Preserve NextIndexes(UBound(NextIndexes) + 1)
                ' The index is recorded even if the picture is rejected below, so it is not tried
                ' again while this wallpaper is built.
                NextIndexes(UBound(NextIndexes)) = ImgIndex
                ImgPath = GetImagePath(ImgIndex)
                ' Forced-collage folders are never returned here.
                If ImgPath <> Nothing AndAlso InStr(ImgPath, ForceCollageFolders) = 0 Then
                    img = New ImageLoader(ImgPath)

                    '/// Can our file type be resized with our GDI+
                    '/// Imageloader library ? load a new image
                    '/// if it cannot.
                    If img.Type = ImageLoader.ImageType.xNone Then
                        img = Nothing
                    Else
                        GetOneImage = True
                        ' With SpanMode 0, a picture that would qualify for spanning is refused,
                        ' matching the test in UpdateWallpapers.
                        If (CanSpan And SpanMode = SpanModeEnums.Discard) _
                            AndAlso _
                            (((img.Width / img.Height) > MinimumDualMonitorAspect) _
                            And img.Width > DisplaysByAspect(DisplaysByAspect.Count).Bounds.Width) Then
                            GetOneImage = False
                        End If 'whether to reject picture because it spans the screen
                    End If
                End If 'whether filename was folder (forced collage)
            End If

            attempts += 1

        Loop While GetOneImage = False

        '// update global array of image file names
        ReDim Preserve ImageFiles(UBound(ImageFiles) + 1)
        ImageFiles(UBound(ImageFiles)) = ImgPath

        'Return value
        GetOneRandomImage = img
GetOut:
    End Function

    '/// Ensure that a newly selected image is not currently displayed  \\\
    '||| |  |  |  |  |  |  |  B O O L E A N    F U N C T I O N S  |  |  | |||
    '/// Search Routine
    Private Function ExistsInArray(ByRef LookIn() As Integer, ByVal Size As Integer, ByVal Find As Integer) As Boolean
        ' Searches only the first Size entries. A Size outside 1..length returns False without
        ' searching.
        Dim Count As Integer

        ExistsInArray = False
        If (Size <= UBound(LookIn) + 1) And Size >= 1 Then
            For Count = 0 To Size - 1
                If LookIn(Count) = Find Then
                    ExistsInArray = True
                    GoTo FoundIt
                End If
            Next
        End If

FoundIt:
    End Function


    '/// Return the rectangle that covers all the given monitors
    Private Function FindDisplayRectangle(ByRef Screens As Collection) As Rectangle
        ' Starts from the primary monitor's bounds whether or not it is in Screens, then takes the
        ' union with the others. Example: a primary at 0,0 1920x1080 and a monitor at -1280,0
        ' 1280x1024 give X -1280, width 3200, height 1080.
        Dim LeftEdge As Integer
        Dim RightEdge As Integer
        Dim TopEdge As Integer
        Dim BottomEdge As Integer
        '//
        Dim DisplayRect As Rectangle
        Dim NextScreen As Screen

        '// Initialize all zone extremities at the primary monitors boundaries
        LeftEdge = Screen.PrimaryScreen.Bounds.Left
        RightEdge = Screen.PrimaryScreen.Bounds.Right
        TopEdge = Screen.PrimaryScreen.Bounds.Top
        BottomEdge = Screen.PrimaryScreen.Bounds.Bottom

        '// Now that that is defined, expand the range with other monitors
        For Each NextScreen In Screens
            If Not NextScreen.Primary Then
                '// Up or down ?
                If NextScreen.Bounds.Left < LeftEdge Then
                    LeftEdge = NextScreen.Bounds.Left
                End If
                If NextScreen.Bounds.Right > RightEdge Then
                    RightEdge = NextScreen.Bounds.Right
                End If
                If NextScreen.Bounds.Top < TopEdge Then
                    TopEdge = NextScreen.Bounds.Top
                End If
                If NextScreen.Bounds.Bottom > BottomEdge Then
                    BottomEdge = NextScreen.Bounds.Bottom
                End If

            End If
        Next NextScreen

        '// Finally, set the return value
        DisplayRect.X = LeftEdge
        DisplayRect.Y = TopEdge
        DisplayRect.Width = RightEdge - LeftEdge
        DisplayRect.Height = BottomEdge - TopEdge

        '// Exit point
        FindDisplayRectangle = DisplayRect
    End Function

    Private Function FindSpanArea() As Rectangle
        'create a rect whos top and bottom will be constrained by first screen
        Dim retval As Rectangle
        ' Screen.FromPoint returns the nearest monitor when no monitor holds the point, so a probe
        ' that lands on the primary means nothing is attached on that side. Each probe sits just
        ' outside the primary, at its vertical middle.
        Dim firstscreen As Screen = Screen.PrimaryScreen
        Dim NextScreen As Screen
        Dim PrevScreen As Screen

        NextScreen = Screen.FromPoint(New Point(firstscreen.Bounds.Right + 1, CInt(firstscreen.Bounds.Y + firstscreen.Bounds.Height / 2)))

        '// the previous screen might not be the actual screen that is 'previous' to the primary
        '// screen, so let's 'walk' the screen arrangement 
        PrevScreen = Screen.FromPoint( _
            New Point( _
                firstscreen.Bounds.Left - 1, _
                CInt(firstscreen.Bounds.Y + firstscreen.Bounds.Height / 2) _
            ) _
        )
        ' No neighbor on either side: the area is the primary alone.
        If NextScreen.Primary And PrevScreen.Primary Then
            retval = firstscreen.Bounds
        ElseIf NextScreen.Primary = False And PrevScreen.Primary = False Then
            'case 1: If there is a 1024x1024 to the left and a
            'smaller screen with a larger height on the right
            '// Then we need a rectangle based on the top of the left screen and the bottom
            '// of the greatest height on the right screen

            retval.X = PrevScreen.Bounds.X
            ' Neighbors on both sides: the area runs from the left monitor's left edge to the
            ' right monitor's right edge. Vertically it keeps only the band all three share, from
            ' the largest top to the smallest bottom.
            retval.Y = firstscreen.Bounds.Y
            retval.Height = firstscreen.Bounds.Height
            retval.Width = NextScreen.Bounds.Right - PrevScreen.Bounds.Left
            If NextScreen.Bounds.Height < retval.Height Then
                retval.Height = NextScreen.Bounds.Height
            End If
            If PrevScreen.Bounds.Height < retval.Height Then
                retval.Height = PrevScreen.Bounds.Height
            End If
            If NextScreen.Bounds.Y > retval.Y Then
                retval.Y = NextScreen.Bounds.Y
            End If
            If PrevScreen.Bounds.Y > retval.Y Then
                retval.Y = PrevScreen.Bounds.Y
            End If
            If firstscreen.Bounds.Bottom < retval.Bottom Then
                retval.Height = firstscreen.Bounds.Bottom - retval.Y
            End If
            If NextScreen.Bounds.Bottom < retval.Bottom Then
                retval.Height = NextScreen.Bounds.Bottom - retval.Y
            End If
            If PrevScreen.Bounds.Bottom < retval.Bottom Then
                retval.Height = PrevScreen.Bounds.Bottom - retval.Y
            End If
        Else
            'CASE 2-A: a normal screen (maybe with a smaller ht) on the left
            'and a larger screen on the right
            If NextScreen.Primary Then
                ' One neighbor: the pair is reordered so firstscreen is the left one, then the
                ' area is the vertical band both share. Example: primary at 0,0 1920x1080 and a
                ' right monitor at 1920,-200 1280x1024 give 0,0 3200x824.
                NextScreen = PrevScreen
            End If
            If NextScreen.Bounds.X < firstscreen.Bounds.X Then
                PrevScreen = NextScreen
                NextScreen = firstscreen
                firstscreen = PrevScreen
            End If
            retval.Location = firstscreen.Bounds.Location
            retval.Height = firstscreen.Bounds.Height
            retval.Width = NextScreen.Bounds.Right - firstscreen.Bounds.Left
            If NextScreen.Bounds.Height < retval.Height Then
                retval.Height = NextScreen.Bounds.Height
            End If
            If NextScreen.Bounds.Y > retval.Y Then
                retval.Y = NextScreen.Bounds.Y
            End If
            If firstscreen.Bounds.Bottom < retval.Bottom Then
                retval.Height = firstscreen.Bounds.Bottom - retval.Y
            End If
            If NextScreen.Bounds.Bottom < retval.Bottom Then
                retval.Height = NextScreen.Bounds.Bottom - retval.Y
            End If
        End If


        FindSpanArea = retval
    End Function

    '/// Return a collection of monitors sorted by
    '/// monitor type
    Private Function GetDisplaysByAspect() As Collection

        ' Insertion sort by width/height, narrowest first. A tie goes after the existing entries,
        ' so equal monitors keep Screen.AllScreens order. The last entry has the widest aspect,
        ' and the span tests read its width.
        Dim SortedScreens As New Collection
        Dim InitMonitor As Boolean = True
        Dim NextScreen As Screen

        '// Monitor configurations (that are supported at this time):
        '// (1) dual monitor: wide, skinny or one of both
        '// (2) single wide or standard monitor

        For Each NextScreen In Screen.AllScreens

            If InitMonitor Then
                SortedScreens.Add(NextScreen)

                '// First monitor will go first because at least 1 monitor is always assumed
                InitMonitor = False
            Else
                '// Starting with the second monitor ...
                Dim idx As Integer

                ' The For limit is read once, so appending at the end does not extend this loop.
                For idx = 1 To SortedScreens.Count
                    '// Find out if a monitor with a wider aspect ratio is already in the collection
                    If (NextScreen.Bounds.Width / NextScreen.Bounds.Height) < _
                        (SortedScreens(idx).Bounds.Width / SortedScreens(idx).Bounds.Height) Then
                        '// If this monitor is more narrow than the currently examined monitor,
                        '// insert into the collection so that the narrowest monitor of the two
                        '// is always first
                        SortedScreens.Add(NextScreen, Before:=idx)
                        Exit For
                    ElseIf idx = SortedScreens.Count Then
                        '// we've reached the end of the list and we have not inserted the newly
                        '// examined monitor into the list yet, so add it at the end
                        SortedScreens.Add(NextScreen, After:=idx)
                    End If
                Next idx

            End If
        Next NextScreen

        GetDisplaysByAspect = SortedScreens
    End Function

    '/// Retrieve full path of image file
    Private Function GetImagePath(ByVal Index As Integer) As String
        ' Maps a 1-based global index onto a file. Folders are walked in FolderSet order. Inside a
        ' folder, files are numbered by extension in SupportedFileTypes order, then in GetFiles
        ' order. GetImageIndex numbers them the same way, so the two must change together. A
        ' forced-collage folder is returned as the folder path itself. Nothing is returned when a
        ' folder vanished or the index passes the total.
        Dim Counted As Integer = 0
        Dim ExtraCnt As Integer = 0
        Dim PictureFiles As ObjectModel.ReadOnlyCollection(Of String)
        Dim StopFolder As String = Nothing
        Dim FoundPath As String = Nothing
        Dim FileIdx As Integer

        '// determine which folder of images will
        '// be shown using a global image index
        FolderSet.MoveFirst()
        While Not FolderSet.EOF
            Counted += FolderSet.FolderImageCount

            '// if the counted files so far is not 
            '// enough yet, we need to verify the
            '// total file count for the folder
            If Counted >= Index _
                OrElse FolderSet.FolderImageCount = 0 Then
                ' Only the folder that would hold the index, or one recorded as empty, is
                ' recounted from disk. The choice of folder then rests on a disk count rather than
                ' on its counter file.
                If FolderSet.FolderCountConfirmed = False Then
                    '// Folder image count pre-empted
                    '// check image count manually

                    '//
                    Counted -= FolderSet.FolderImageCount

                    '// Force refresh of the folder
                    FolderSet.FolderImageCount = _
                        GetFolderImageCount( _
                            FolderSet.FolderPath, True)
                    FolderSet.FolderCountConfirmed = True
                    Counted += FolderSet.FolderImageCount
                End If
            End If

            If Counted >= Index Then

                '// This is our collage folder !!!
                If InStr(FolderSet.FolderPath, ForceCollageFolders) > 0 Then
                    FoundPath = FolderSet.FolderPath
                    GoTo GotOne
                End If

                '// Save this folder in case of failure
                If StopFolder = Nothing Then
                    ' The first folder that covered the index. If no file is found anywhere, the
                    ' folders up to this one are recounted after the loop.
                    StopFolder = FolderSet.FolderPath
                End If

                '// Suffix loop
                For Each FileExt As String In SupportedFileTypes
                    Try
                        PictureFiles = My.Computer.FileSystem _
                            .GetFiles( _
                                FolderSet.FolderPath, _
                                Microsoft.VisualBasic.FileIO.SearchOption _
                                    .SearchTopLevelOnly, _
                                { _
                                    "*." & FileExt _
                                } _
                            )

                        '// did we find what we are looking for ?
                        FileIdx = Index - (Counted + ExtraCnt - FolderSet.FolderImageCount)
                        ' Worked example: folders A with 5 images and B with 8, Index 9. At B
                        ' Counted is 13, so the position inside B is 9 - (13 - 8) = 4. If B holds
                        ' 2 bmp files, 4 > 2, so ExtraCnt becomes 2 and the gif pass looks for 9 -
                        ' (13 + 2 - 8) = 2, the second gif.
                        If PictureFiles.Count >= FileIdx Then
                            '// create the absolute file name
                            FoundPath = PictureFiles(FileIdx - 1)
                            GoTo GotOne

                        Else
                            '//  ... GrandTotal + current total found thus far
                            ExtraCnt += PictureFiles.Count
                        End If

                    Catch NfEx As System.IO.DirectoryNotFoundException
                        '// Folder is missing ? Try to solve the issue
                        '// and give up on this search
                        UpdateFolders(False)
                        ' The folder list is rescanned and Nothing returned. Both callers treat
                        ' Nothing as a miss and pick again.
                        GoTo GotOne

                    Catch ex As Exception
                        Throw

                    End Try

                Next   'FileExt
                '//  ... End Suffix loop

                '// some items are missing
                If FolderSet.FolderImageCount > ExtraCnt Then
                    ' Fewer files exist than were counted. Counted drops by the shortfall and the
                    ' smaller count is saved. Counted then falls below Index again, so the walk
                    ' continues into later folders.
                    Counted += (ExtraCnt - FolderSet.FolderImageCount)

                    '// Update the Folder Set Image Count
                    FolderSet.FolderImageCount = ExtraCnt

                    '// Save the new folder count
                    WriteCounterFile(FolderSet.FolderPath, ExtraCnt)
                End If

                '// No images were available in this directory, update both
                '// index values to reset the process
                ExtraCnt = 0
            End If  'Counted >= Index

            ' Ends the search with Nothing once the total no longer reaches the index, for example
            ' after counts were lowered above.
            If FolderSet.TotalImageCount < Index Then
                '// if total image count is not enough
                '// we either lost some images, or the
                '// global total is erroneous.  We exit
                '// and try a total new folder arrangement
                GoTo GotOne
            End If

            FolderSet.MoveNext()
        End While

        '// Refresh all paths below the collage folder
        UpdateSomeFolders(StopFolder)

GotOne:
        'return
        GetImagePath = FoundPath
    End Function


    '/// Return FolderSet index based on image file name
    '///
    '/// 0 = no image
    '/// > 0 = image
    Private Function GetImageIndex(ByVal Path As String) As Integer
        ' Inverse of GetImagePath. The index is the image count of every folder before Path's
        ' folder plus the file's position there, counted by extension in SupportedFileTypes order.
        ' Returns 0 when the folder is not in FolderSet. Matching is an exact string comparison
        ' against GetFiles output, so Path must be in that same form.
        Dim Counted As Integer = 0
        Dim Found As Boolean = False
        Dim Folder As String
        Dim File As String
        Dim Index As Integer = 0

        '// Extract folder from file path
        If (My.Computer.FileSystem.GetFileInfo(Path).Attributes _
            And IO.FileAttributes.Directory) = IO.FileAttributes.Directory Then
            Folder = Path
            File = Nothing
        Else
            ' Splits at the last backslash into the folder, without its trailing separator, and
            ' the bare file name.
            Folder = Left(Path, InStrRev(Path, "\") - 1)
            File = Mid(Path, InStrRev(Path, "\") + 1)
        End If

        '// Locate folder
        FolderSet.MoveFirst()
        While Not FolderSet.EOF
            If FolderSet.FolderPath = Folder Then
                '// We found our folder
                Found = True
                Exit While
            End If

            '// Increase file count
            Counted += FolderSet.FolderImageCount
            FolderSet.MoveNext()
        End While

        '// Verify file indexes in our folder
        If Found = False Then
            '// Really ? Could not locate the requested file
            GoTo Done
        End If

        '// a folder points to its first image
        If File = Nothing Then
            ' A folder path maps to its folder's first index. The file loop below never matches a
            ' folder path, so this value stands.
            Index = Counted + 1
        End If

        '/////////////////////////////////
        '// the file name points to, get the index
        '// for that file.
        Dim FileType As String
        For Each FileType In SupportedFileTypes
            Try
                For Each RealName As String In My.Computer.FileSystem _
                    .GetFiles( _
                        Folder, _
                        Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, _
                        { _
                            "*." & FileType _
                        } _
                    )
                    'increment counter base on every file read
                    Counted += 1

                    '// then oportunistically increase the index
                    If RealName = Path Then
                        Index = Counted
                        GoTo Done
                    End If
                Next

                '// If we get here no image is in this folder,
                '// or at the very least not of this file type
            Catch NfEx As System.IO.DirectoryNotFoundException
                '// Folder is missing ? Try to solve the issue
                UpdateFolders(False)
                'stop this search, since we already updated the search path
                Exit For

            Catch ex As Exception
                Throw

            End Try

        Next

Done:
        'Return
        GetImageIndex = Index
    End Function

    '/// Count the images of a folder, using its counter file when possible
    Private Function GetFolderImageCount( _
        ByVal Dir As String, _
        ByVal ForceRefresh As Boolean, _
        Optional ByRef Confirmed As Boolean = False) As Integer
        ' Returns the number of supported images directly in Dir, read from its counter file. The
        ' count is taken from disk instead when ForceRefresh is set, when the file is missing, or
        ' when the file reads as zero before FolderSet is initialized. Confirmed is True only when
        ' the count came from disk or the folder is gone. CounterFilename starts with a backslash,
        ' so Dir must not end with one.
        Dim Count As Integer
        Dim FileType As String
        Dim CounterContents As String = Nothing

        Confirmed = False
        Try
            CounterContents = My.Computer _
                .FileSystem.ReadAllText(Dir & CounterFilename)

            '// we have a counter file... is the contents zero
            '// as the result of a reset because this is the first
            '// folder count request in this initialization 
            If FolderSet.IsInitialized = False AndAlso Val(CounterContents) = 0 Then
                '// Change the value anyway
                ForceRefresh = True
            End If
        Catch e As System.IO.FileNotFoundException
            '// No folder count written yet: let's count images the hard way
            ForceRefresh = True
        Catch f As System.IO.DirectoryNotFoundException
            '// LoadDirectories is recursive, so the next Image_Routine call
            '// will update the folder count.
            Confirmed = True
            ' A missing folder counts as 0 and as confirmed, so callers do not recount it.
            Return 0

        Catch ex As Exception
            Throw
        End Try

        If ForceRefresh Then
            For Each FileType In SupportedFileTypes
                Count += My.Computer.FileSystem.GetFiles( _
                    Dir, _
                    Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, _
                    { _
                        "*." & FileType _
                    } _
                ).Count
            Next

            '// An updated count may also reset the nagative value
            '// shift created by prematurely shutting down the screensaver
            If CounterContents = Nothing OrElse Count <> Val(CounterContents) Then
                ' Written only when the disk count differs, so an unchanged folder causes no
                ' write.
                WriteCounterFile(Dir, Count)
            End If
            Confirmed = True

        Else
            '// Use precomputed value
            Count = CInt(Val(CounterContents))

        End If


        'force collage count
        If Count > 0 AndAlso InStr(Dir, ForceCollageFolders) > 0 Then
            '// Here we trick the main loop to believe that there are
            '// images available for this folder IF SmartWall is enabled
            If UseCollage Then
                ' A non-empty forced-collage folder counts as one image, so the whole folder takes
                ' a single index. With collage off it takes none and cannot be picked.
                Count = 1
            Else
                Count = 0
            End If
        End If

        '// Exit point
        GetFolderImageCount = Count

    End Function

    '/// Save the image count of a folder in a hidden counter file
    Private Sub WriteCounterFile(ByRef Dir As String, ByVal Count As Integer)
        ' The hidden attribute is cleared before writing, because overwriting a hidden file in the
        ' create mode that WriteAllText uses fails with an access error. A missing file is no
        ' error here; it is created below.
        Try
            My.Computer.FileSystem.GetFileInfo(Dir & CounterFilename).Attributes _
                = IO.FileAttributes.Normal
        Catch FnF As System.IO.FileNotFoundException
            Err.Clear()
        Catch ex As Exception
            Throw
        End Try

        My.Computer.FileSystem.WriteAllText( _
            Dir & CounterFilename, Count.ToString, False)

        '// hide the file
        My.Computer.FileSystem.GetFileInfo(Dir & CounterFilename).Attributes _
            = IO.FileAttributes.Hidden

    End Sub

    '/// Create a listing of directories found in and below the current
    '/// directory. Then include the current directory in the list.
    '/// Finally the directory names must pass a filter before being
    '/// added to the library list.
    Public Sub UpdateFolders(ByVal ForceAll As Boolean)
        '// Confirmation value is not needed here
        Dim ResultConfirmed As Boolean
        ' Adds or refreshes every folder below the startup folder, then the startup folder itself
        ' last. A folder is skipped when a forced-collage name sits above it, when its path
        ' contains IgnoreName, or when collage is on and its path contains IgnoreCollageFolders.
        Dim Count As Integer
        Dim ForceColIdx As Integer

        For Each AbsPath As String In My.Computer _
            .FileSystem.GetDirectories( _
                Application.StartupPath, _
                Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories _
            )

            '// filter all folder names containing the forced
            '// We do not enter these folders on a folder scan.
            '// But a collected list is incremented (picture count)
            '// before sending the picture to the screen saver for
            '// a dual monitor image
            ForceColIdx = InStr(AbsPath, ForceCollageFolders)
            If ForceColIdx > 0 Then
                ' ForceColIdx stays nonzero only when a backslash follows the match.
                ' "...\pics\allcollage" has none, so the forced-collage folder itself is listed;
                ' "...\pics\allcollage\sub" has one and is skipped.
                ForceColIdx = InStr(ForceColIdx, AbsPath, "\")
            End If

            '// and only add folders that do not match the exclusion list
            If ForceColIdx = 0 AndAlso _
                (IgnoreName = Nothing Or _
                InStr(AbsPath, IgnoreName) = 0) AndAlso _
                Not (Collage And InStr(AbsPath, IgnoreCollageFolders) > 0) Then

                '// Get the folders image count
                Count = GetFolderImageCount(AbsPath, ForceAll, ResultConfirmed)

                '// if we find our folder we want to keep, update
                '// the current folder count
                If FolderSet.Find(AbsPath) Then
                    FolderSet.FolderImageCount = Count
                    ' Or keeps a folder confirmed once it has been counted from disk.
                    FolderSet.FolderCountConfirmed =
                        FolderSet.FolderCountConfirmed Or ResultConfirmed
                Else
                    '// Otherwise, let's add the new folder to the list
                    FolderSet.Add(AbsPath, Count, ResultConfirmed)
                End If
            End If
        Next

        '// make sure to include the image in the working directory
        Count = GetFolderImageCount( _
            Application.StartupPath, _
            ForceAll, _
            ResultConfirmed)
        If FolderSet.Find(Application.StartupPath) Then
            FolderSet.FolderImageCount = Count
            FolderSet.FolderCountConfirmed =
                FolderSet.FolderCountConfirmed Or ResultConfirmed
        Else
            FolderSet.Add( _
                Application.StartupPath, _
                Count, _
                ResultConfirmed)
        End If
    End Sub

    '/// Create a listing of directories found in and below the current
    '/// and starting with the first folder on the list until it reaches
    '/// the StopPath folder. Always assume a match for this iteration.
    Public Sub UpdateSomeFolders( _
        ByRef StopPath As String _
        )
        '// Confirmation value is not needed here
        Dim Count As Integer
        ' Same filter as UpdateFolders, but every count is taken from disk. The scan stops on
        ' reaching StopPath, which is not recounted. When StopPath is not among the subfolders,
        ' all of them are recounted.
        Dim ForceColIdx As Integer

        For Each AbsPath As String In My.Computer _
            .FileSystem.GetDirectories( _
                Application.StartupPath, _
                Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories _
            )

            If AbsPath = StopPath Then Exit For

            '// filter all folder names containing the forced
            '// We do not enter these folders on a folder scan.
            '// But a collected list is incremented (picture count)
            '// before sending the picture to the screen saver for
            '// a dual monitor image
            ForceColIdx = InStr(AbsPath, ForceCollageFolders)
            If ForceColIdx > 0 Then
                ForceColIdx = InStr(ForceColIdx, AbsPath, "\")
            End If

            '// and only add folders that do not match the exclusion list
            If ForceColIdx = 0 AndAlso _
                (IgnoreName = Nothing Or _
                    InStr(AbsPath, IgnoreName) = 0) AndAlso _
                Not (Collage And InStr(AbsPath, IgnoreCollageFolders) > 0) Then

                '// Confirm the picture count for this folder
                Count = GetFolderImageCount(AbsPath, True, Nothing)

                '// if we find our folder we want to keep, update
                '// the current folder count
                If FolderSet.Find(AbsPath) Then
                    FolderSet.FolderImageCount = Count
                    FolderSet.FolderCountConfirmed = True
                Else
                    '// Otherwise, let's add the new folder to the list
                    FolderSet.Add(AbsPath, Count, True)
                End If
            End If

        Next

    End Sub

    '/// Create the data array for the image preferences
    Private Sub ReadIniFile()
        '// Set values to when last screen saver ended
        TimerInterval = ReadIniValue(IniFile, IntervalVar, IntervalMin, IntervalMax, IntervalDefault)
        RunTime = ReadIniValue(IniFile, RunTimeVar, RunTimeMin, RunTimeMax, RunTimeDefault)
        ImgDelay = ReadIniValue(IniFile, ImgDelayVar, ImgDelayMin, ImgDelayMax, ImgDelayDefault)
        SmallGapSize = ReadIniValue(IniFile, SmallGapVar, GapMin, GapMax, GapDefault)
        Max2DPercent = ReadIniValue(IniFile, Max2DSizeVar, Collage2DSizeMin, Collage2DSizeMax, Max2DSizeDefault)
        Min2DPercent = ReadIniValue(IniFile, Min2DSizeVar, Collage2DSizeMin, Collage2DSizeMax, Min2DSizeDefault)
        SpanMode = ReadIniValue(IniFile, SpanModeVar, SpanModeMin, SpanModeMax, SpanModeDefault)
        CollageMode = ReadIniValue(IniFile, CollageModeVar, CollageModeMin, CollageModeMax, CollageModeDefault)
        Tile2DDirection = ReadIniValue(IniFile, Tile2DDirectionVar, Tile2DDirectionMin, Tile2DDirectionMax, Tile2DDirectionDefault)
        BGColor = Color.FromArgb(ReadIniValue(IniFile, BGColorVar, ColorMin, ColorMax, ColorDefault))
        SmartAspect = ReadIniValue(IniFile, AspectVar, UseAspectDefault)
        CanSpan = ReadIniValue(IniFile, SpanVar, UseSpanModeDefault)
        CanGrow = ReadIniValue(IniFile, GrowVar, EnlargeDefault)
        IgnoreName = ReadIniValue(IniFile, IgnoreVar, IgnoreMax, IgnoreDefault)
        Collage = ReadIniValue(IniFile, CollageVar, CollageDefault)


    End Sub

    Private Function ReadIniValue(ByRef IniFile As String, ByRef Name As String, ByVal DefaultValue As Boolean) As Boolean
        ' Looks up the first occurrence of "Name = " anywhere in the text, spaced exactly so. No
        ' key name may be the tail of another key name, or the lookup would match inside the
        ' longer key. Only the start of the value is compared, so "yes" or "no" followed by more
        ' text still counts; anything else gives DefaultValue.
        Dim StartPos As Integer

        StartPos = InStr(IniFile, Name & " = ")
        If StartPos > 0 Then
            StartPos += Len(Name & " = ")
            If Mid(IniFile, StartPos, _
                Len(IniTrueValue)) = IniTrueValue Then
                ReadIniValue = True
            ElseIf Mid(IniFile, StartPos, _
                Len(IniFalseValue)) = IniFalseValue Then
                ReadIniValue = False
            Else
                ReadIniValue = DefaultValue
            End If
        Else
            ReadIniValue = DefaultValue
        End If

    End Function

    Private Function ReadIniValue( _
        ByRef IniFile As String, _
        ByRef Name As String, _
        ByVal Max As Integer, _
        ByRef DefaultValue As String _
    ) As String
        ' The value runs to the end of its line. A value longer than Max characters gives
        ' DefaultValue; IgnoreName uses IgnoreMax, 8.
        Dim StartPos As Integer
        Dim EndPos As Integer

        StartPos = InStr(IniFile, Name & " = ")
        If StartPos > 0 Then
            StartPos += Len(Name & " = ")
            EndPos = InStr(StartPos, IniFile, vbNewLine)
            If EndPos > 0 Then
                ReadIniValue = Mid(IniFile, StartPos, EndPos - StartPos)
            Else
                ReadIniValue = Mid(IniFile, StartPos)
            End If
            If Len(ReadIniValue) > Max Then
                ReadIniValue = DefaultValue
            End If
        Else
            ReadIniValue = DefaultValue
        End If

    End Function

    Private Function ReadIniValue(ByRef IniFile As String, ByRef Name As String, ByVal Min As Integer, ByVal Max As Integer, ByVal DefaultValue As Integer) As Integer
        ' Val reads the leading number and gives 0 for plain text. A result outside Min..Max gives
        ' DefaultValue, so a stored Interval of 0 falls back to 4.
        Dim StartPos As Integer
        Dim EndPos As Integer

        StartPos = InStr(IniFile, Name & " = ")
        If StartPos > 0 Then
            StartPos += Len(Name & " = ")
            EndPos = InStr(StartPos, IniFile, vbNewLine)
            If EndPos > 0 Then
                ReadIniValue = CInt(Val(Mid(IniFile, StartPos, EndPos - StartPos)))
            Else
                ReadIniValue = CInt(Val(Mid(IniFile, StartPos)))
            End If
            If ReadIniValue < Min Or ReadIniValue > Max Then
                ReadIniValue = DefaultValue
            End If
        Else
            ReadIniValue = DefaultValue
        End If

    End Function

    Private Sub UpdateIniValue(ByRef Name As String, ByRef Value As String)
        ' Edits only the in-memory text; nothing reaches disk until SaveIniFile. An existing key
        ' has its value replaced up to the end of its line; a new key is appended on a new line.
        Dim Contents As String
        Dim StartPos As Integer
        Dim EndPos As Integer
        Dim NewString As String

        Contents = IniFile
        StartPos = InStr(Contents, Name & " = ")
        If StartPos > 0 Then
            NewString = Left(Contents, StartPos - 1) _
                & Name & " = " & Value
            EndPos = InStr(StartPos, Contents, vbNewLine)
            If EndPos <> 0 Then
                NewString = NewString & Mid(Contents, EndPos)
            End If
        Else
            NewString = Contents & vbNewLine & Name & " = " & Value
        End If
        IniFile = NewString

    End Sub

    Public Sub SaveIniFile()
        ' Overwrites the whole file with the in-memory text, including every change made through
        ' the setters.
        My.Computer.FileSystem.WriteAllText(Application.StartupPath & "\" & IniFileName, IniFile, False)

    End Sub

    '/// Create a collage that forces itself on the wallpaper.
    Private Sub ForceCollage(ByRef EmptyWall As Graphics, ByVal DisplayArea As Rectangle, ByVal Dir As String)
        ' Draws every image of Dir in a near-square grid, in shuffled order. More than
        ' ForceCollageMaxCount images raise error 525 before any slot past the array is written.
        ' An empty folder has its count reset to zero and unconfirmed, and one random picture is
        ' drawn centered instead, always enlarged to fit.
        Dim ForceImgs(ForceCollageMaxCount - 1) As String '150 element array (zero based)
        Dim ImgCntr As Integer = 0
        Dim ForceImg As ImageLoader
        '//
        Dim ColCount As Integer
        Dim RowCount As Integer
        Dim TileSize As Size
        Dim TileRect As Rectangle
        Dim SpaceLeft As Integer
        Dim SpaceTop As Integer
        Dim ColIdx As Integer = 0
        Dim RowIdx As Integer = 0
        '//
        Dim PictureFiles As ObjectModel.ReadOnlyCollection(Of String)

        Dim idx As Integer = 0

        '// 1 Filter = 1 file type
        For Each fileType As String In SupportedFileTypes

            '// Fetch the picture files for this filter
            PictureFiles = My.Computer.FileSystem _
                .GetFiles( _
                    Dir, _
                    Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, _
                    { _
                        "*." & fileType _
                    } _
                )

            If ImgCntr + PictureFiles.Count > ForceCollageMaxCount Then
                Err.Raise(Number:=525,
                       Source:="ForceCollage",
                       Description:="There are too many images to force a collage for" _
                            & vbNewLine & Dir)
            End If 'exceeded max picture capacity

            '// Then add each file name to the array
            For Each AbsFile As String In PictureFiles

                ForceImgs(ImgCntr) = AbsFile
                ImgCntr += 1

            Next
        Next

        '/// We want to guarantee a new image
        '/// if the collage failed.  The collage
        '/// will fail if a folder's image count
        '/// is not restored to the reality
        '/// on the drive
        If ImgCntr = 0 Then

            '// A single message pops up around here
            If FolderSet.Find(Dir) Then
                FolderSet.FolderImageCount = 0
                FolderSet.FolderCountConfirmed = False
                WriteCounterFile(Dir, 0)
            End If

            ForceImg = GetOneRandomImage()
            If Not IsNothing(ForceImg) Then
                TileRect.Size = SizeImage( _
                    DisplayArea.Size, ForceImg.Size, True)
                'Default the location to the bounding box
                TileRect.Location = DisplayArea.Location
                'Center the tile on the bounding box
                TileRect.X += (DisplayArea.Width - TileRect.Width) \ 2
                TileRect.Y += (DisplayArea.Height - TileRect.Height) \ 2
                DrawImage(EmptyWall, ForceImg, TileRect)
            End If



        Else
            '/// We have at least one image to use in our collage

            '// Mix the images up
            RandomizeStringArray(ForceImgs, ImgCntr - 1)

            '// Calculate the size in tiles of the collage
            ColCount = CInt(Math.Ceiling(ImgCntr ^ 0.5))
            ' 7 images give ceil(sqrt 7) = 3 columns and rows, a 3x3 grid. 5 images fit in 3x2, so
            ' a landscape area drops a row and a portrait area drops a column.
            RowCount = ColCount

            '// May be able to remove a row from the bottom ...
            If ImgCntr <= ColCount * (ColCount - 1) Then
                'only here of square and 2:3 rectangular nX(n+1) grid configurations
                If DisplayArea.Width / DisplayArea.Height > 1 Then
                    RowCount -= 1
                Else
                    ColCount -= 1
                End If
            End If

            '// Get each tiles size
            TileSize = New Size( _
                DisplayArea.Width \ ColCount, _
                DisplayArea.Height \ RowCount)

            '// Calculate the left and bottom offsets to center
            SpaceLeft = (DisplayArea.Width - (TileSize.Width * ColCount)) \ 2
            ' Integer division leaves spare pixels, split evenly on both sides. Example: 1000 px
            ' wide with 3 columns gives 333 px tiles, 1 spare px and a left offset of 0.
            SpaceTop = (DisplayArea.Height - (TileSize.Height * RowCount)) \ 2

            '// Draw the tiles, one row after the other
            For idx = ImgCntr To 1 Step -1

                'Set the source image ...
                ForceImg = New ImageLoader(ForceImgs(idx - 1))
                'and size the tile
                TileRect.Size = SizeImage(TileSize, ForceImg.Size, CanGrow)

                '// move to next row when we fill the current row
                If ColIdx = ColCount Then
                    ' Tiles fill each row left to right, ColCount per row.
                    ColIdx = 0
                    RowIdx += 1
                End If

                '/// Top-left:   top-left default to the area top-left point
                TileRect.Location = DisplayArea.Location
                ' shift the box from the left by half the extra space
                TileRect.X += SpaceLeft + ColIdx * TileSize.Width _
                    + (TileSize.Width - TileRect.Width) \ 2
                'shift the box from the top by half the extra space
                TileRect.Y += SpaceTop + RowIdx * TileSize.Height _
                    + (TileSize.Height - TileRect.Height) \ 2

                'Draw the tile
                DrawImage(EmptyWall, ForceImg, TileRect)

                'Move to the next column for the next tile
                ColIdx += 1
            Next
        End If

    End Sub

    '/// Shuffle the first elements of a string array
    Private Sub RandomizeStringArray(ByRef TheArray() As String, ByVal Ubound As Integer)
        ' Fisher-Yates shuffle of entries 0..Ubound. Next(0, ComparePos + 1) picks from
        ' 0..ComparePos inclusive. A Ubound of 0 leaves the array as it is, and entries past
        ' Ubound are never touched.
        Dim ComparePos As Integer
        Dim CopyString As String
        Dim TempIdx As Integer

        For ComparePos = Ubound To 1 Step -1
            TempIdx = Selector.Next(0, ComparePos + 1)
            '///
            CopyString = TheArray(ComparePos)
            TheArray(ComparePos) = TheArray(TempIdx)
            TheArray(TempIdx) = CopyString
        Next ComparePos
    End Sub

End Class
