' Shows one image or video at a time from a folder: a path from the command line or a drop is
' opened, then every supported file in its folder is listed, sorted by name and stepped through
' with wrap-around. Images are shown with their EXIF orientation applied as a layout rotation, and
' videos are handed to the player control. A user's turn is animated on screen and only written to
' the file when the image is left (next, previous, delete, slideshow, the PBY buttons or closing),
' through SaveImageRoate. Zoom is kept as an exponent of ZoomRatio and mirrored between each
' control and its _Copy twin, with the flags zooming, ZoomCheckUpdating and
' ZoomControlValueUpdating stopping the handlers from re-entering each other. Window state and
' settings are read in Initialized and written in Closing.
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation

Namespace Photo_CalleTia
Public Class WindowMain

#Region "Definitions"
    '窗体状态
    Private MyState As New MyFunctionClass.myState
    ''' <summary>
    ''' User settings; the setup dialog works on this very object, and a cancelled dialog puts back
    ''' the instance saved before it opened.
    ''' </summary>
    Private MySetting As New MyFunctionClass.mySetting

    '打开的文件
    Private OpeningFileName As String
    ''' <summary>
    ''' Position of the shown file in OpeningPath; the read-ahead thread reads it too, so it can
    ''' change under that thread.
    ''' </summary>
    Private OpeningFileIndex As Integer
    ''' <summary>
    ''' Supported files of the current folder, name-sorted once OpenPath has filled it; its order
    ''' defines next and previous.
    ''' </summary>
    Private OpeningPath As New FileListInPath
    ''' <summary>
    ''' Stream behind the displayed BitmapImage; it stays open while the image is shown and is
    ''' closed before the file is rewritten, deleted or has its metadata saved.
    ''' </summary>
    Private imageStreamSource As FileStream
    ''' <summary>
    ''' Width and height as seen after the current turn: OpenImage swaps them for a 90-degree
    ''' orientation and each rotate button swaps them again.
    ''' </summary>
    Private openingImageWidth As Integer
    Private openingImageHeight As Integer
    ''' <summary>
    ''' Cumulative angle in degrees; the buttons add plus or minus 90 without wrapping, so readers
    ''' use Mod 360 or Mod 180 (four right turns give 360, and 360 Mod 360 is 0).
    ''' </summary>
    Private openingImageRoate As Integer = 0
    ''' <summary>
    ''' Set by the rotate buttons and cleared by OpenImage and after a save; SaveImageRoate writes
    ''' nothing unless it is True.
    ''' </summary>
    Private openingImageRoateChanged As Boolean = False
    ' The turn that RoateImageFile has already written into the open file's pixels.
    Private openingImageRoateSaved As Integer = 0

    '是否展示Home页面的最开始PBY图片
    Private LoadPageByYearDate As Boolean = False
    ''' <summary>
    ''' Set on first run (no stored date); Loaded then opens the web page.
    ''' </summary>
    Private LoadPageByJustSetup As Boolean = False

    '窗体标题
    Private MeTitle As String

    '定值
    Private Const ZoomRatio As Double = 1.23

    ''' <summary>
    ''' Paths waiting to be opened, from the command line or a drop; NewOpenFiles walks them in
    ''' order.
    ''' </summary>
    Private OpenFilesName() As String
#End Region

    ''' <summary>
    ''' Semicolon-joined extension lists tested with String.Contains, so a lower-cased extension
    ''' matches wherever it occurs inside the string.
    ''' </summary>
    Public Const ImageType As String = ".jpg;.jpeg;.bmp;.png;.gif;.tif;.tiff;.wdp"
    Public Const VideoType As String = ".drv-ms;.mpeg;.mpg;.m1v;.mpe;.ifo;.vob;.asf;.wm;.wmv;.wmd;.avi"

    ''' <summary>
    ''' A started thread cannot be started again, so a fresh Thread is put here before each run;
    ''' IsAlive keeps two read-aheads from overlapping.
    ''' </summary>
    Private backThread As New Thread(AddressOf OpenNextImageToCache)
    ''' <summary>
    ''' Index shown before a navigation; ShowImage stops skipping unopenable files when it wraps
    ''' back to this index.
    ''' </summary>
    Private OldOpenedIndex As Integer

    ''' <summary>
    ''' Operation codes and flags for SHFileOperation; FO_DELETE combined with FOF_ALLOWUNDO sends
    ''' the file to the Recycle Bin instead of removing it for good.
    ''' </summary>
    Private Const FO_DELETE As Integer = 3
    Private Const FOF_ALLOWUNDO As Integer = 64
    Private Const SHERB_NORMAL As Integer = 0
    Private Const FO_MOVE As Integer = 1
    Private Const FO_COPY As Integer = 2

    ''' <summary>
    ''' The Unicode entry point is used, so paths outside the ANSI code page reach the shell as
    ''' they are; SHFILEOPSTRUCT's strings are marshalled as Unicode to match.
    ''' </summary>
    Private Declare Unicode Function SHFileOperation Lib "Shell32.dll" Alias "SHFileOperationW" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    ''' <summary>
    ''' The tooltips are set on both button sets because either set can be on screen. Stored state
    ''' is then read, the web page flags are decided, size and volume are restored, and the settings
    ''' are applied before the PBY counters are shown.
    ''' </summary>
    Private Sub WindowMain_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        '设定提示文字
        ButtonDel.ToolTip = My.Resources.UI_Text.ButtonDel
        ButtonRoateL.ToolTip = My.Resources.UI_Text.ButtonRoateL
        ButtonRoateR.ToolTip = My.Resources.UI_Text.ButtonRoateR
        ButtonNext.ToolTip = My.Resources.UI_Text.ButtonNext
        ButtonPrevious.ToolTip = My.Resources.UI_Text.ButtonPrevious
        ButtonSlide.ToolTip = My.Resources.UI_Text.ButtonSlide
        ZoomCheck.ToolTip = My.Resources.UI_Text.CheckZoomDefault

        ButtonDel_Copy.ToolTip = My.Resources.UI_Text.ButtonDel
        ButtonRoateL_Copy.ToolTip = My.Resources.UI_Text.ButtonRoateL
        ButtonRoateR_Copy.ToolTip = My.Resources.UI_Text.ButtonRoateR
        ButtonNext_Copy.ToolTip = My.Resources.UI_Text.ButtonNext
        ButtonPrevious_Copy.ToolTip = My.Resources.UI_Text.ButtonPrevious
        ButtonSlide_Copy.ToolTip = My.Resources.UI_Text.ButtonSlide
        ZoomCheck_Copy.ToolTip = My.Resources.UI_Text.CheckZoomDefault

        Me.Title = My.Resources.UI_Text.WindowMainTitle
        MeTitle = " - " & My.Resources.UI_Text.WindowMainTitle

        '读取设置
        MyState.Load()
        Me.UserControlTextAD.LastadBackDate = MyState.LastadBackDate
        Me.UserControlTextAD.LastUpdateDate = MyState.LastUpdateDate

        ' A Date field that was never saved holds the default value, which compares equal to
        ' Nothing and marks a first run; the current time is stored so the next launch is not
        ' treated as one.
        If MyState.LastHomeByYearDate = Nothing Then
            MyState.LastHomeByYearDate = Now()
            LoadPageByJustSetup = True
        ElseIf MyState.LastHomeByYearDate.AddDays(60) < Now() Or MyState.LastHomeByYearDate > Now.AddDays(1) Then
            ' Both ad-control dates are moved to now along with the flag, so they are persisted as
            ' now when the window closes.
            Me.UserControlTextAD.LastadBackDate = Now() 'ADback动画
            Me.UserControlTextAD.LastUpdateDate = Now() 'ADback动画
            LoadPageByYearDate = True
        End If

        Me.Height = MyState.WindowHeight
        Me.Width = MyState.WindowWidth
        Me.WindowState = MyState.WindowState
        Me.VideoPlayer.VideoVolume = MyState.Volume
        MySetting.Load()
        ApplySettings()

        PBYButton_Copy.SetupTimes = MyState.SettingTimes
        Me.PBYButton.SetupTimes = MyState.SettingTimes
        Me.PBYButton.PBYButtonTimes = MyState.PBYTimes
        PBYButton_Copy.PBYButtonTimes = MyState.PBYTimes
        ' In wide-screen mode CtrlBar is collapsed, so the counters are shown on the _Copy button,
        ' the one still visible.
        If MySetting.IsWideScreen Then
            PBYButton_Copy.ShowInfoPBYButton(MyState.PBYTimes)
        Else
            Me.PBYButton.ShowInfoPBYButton(MyState.PBYTimes)
        End If
    End Sub
    ''' <summary>
    ''' Layout, button size and skin are applied together; both startup and the setup dialog call
    ''' this, so every setting comes back in one place.
    ''' </summary>
    Private Sub ApplySettings()
        ApplyIsWideScreen(MySetting.IsWideScreen)
        ApplyButtonSize(MySetting.ButtonSize)
        ApplySkinStyle(MySetting.SkinStyle)
    End Sub
    Private Sub ApplyButtonSize(ByVal Size As Double)
        Me.PBYButton.Width = Size
        Me.PBYButton.Height = Size
    End Sub
    Private Sub ApplyIsWideScreen(ByVal IsWideScreen As Boolean)
        If IsWideScreen Then
            Me.CtrlBar.Visibility = Windows.Visibility.Collapsed
        Else
            Me.CtrlBar.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Loading a skin replaces the window's whole resource dictionary. If the named skin fails the
    ''' default dictionary is tried, and if that fails too the current resources stay.
    ''' </summary>
    Private Sub ApplySkinStyle(ByVal SkinStyle As MyFunctionClass.mySetting.SkinStyles)
        Try
            Me.Resources = Application.LoadComponent(New Uri(MyFunctionClass.mySetting.GetSkinStyleName(SkinStyle) & ".xaml", UriKind.Relative))
        Catch ex As Exception
            Try
                Me.Resources = Application.LoadComponent(New Uri("ResourceDictionaryDefault.xaml", UriKind.Relative))
            Catch
            End Try
        End Try

        ' Called after the swap so the metadata control takes up the new dictionary's styles.
        Me.ImageMetadata.SetSkinStyle()
    End Sub
    ''' <summary>
    ''' The setup counter is bumped first. oldSetting is filled from MySetting before the dialog
    ''' receives MySetting itself, and the three handlers preview size, layout and skin while the
    ''' dialog is open. OK saves the dialog's settings (and may reset the stored state and
    ''' counters); cancel restores oldSetting. ApplySettings then runs on both paths, so any preview
    ''' is replaced by the settings actually kept.
    ''' </summary>
    Private Sub PBYButton_ButtonSetup_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PBYButton_Copy.ButtonSetup_click, PBYButton.ButtonSetup_click
        MyState.SettingTimes += 1
        Me.PBYButton.SetupTimes = MyState.SettingTimes
        PBYButton_Copy.SetupTimes = MyState.SettingTimes

        '更改设置
        Dim oldSetting As New MyFunctionClass.mySetting
        oldSetting.GetValue(MySetting)
        Dim SettingWindow As New WindowSetup
        SettingWindow.mySetting = MySetting
        SettingWindow.Icon = Me.Icon
        SettingWindow.Owner = Me

        AddHandler SettingWindow.ButtonSizeChanged, AddressOf Setting_ButtonSizeChanged
        AddHandler SettingWindow.IsWideScreenChanged, AddressOf Setting_IsWideScreenChanged
        AddHandler SettingWindow.SkinStyleChanged, AddressOf Setting_SkinStyleChanged

        ' The window is dimmed while the modal dialog is up and restored to full opacity after it
        ' closes.
        Me.Opacity = 0.65
        If SettingWindow.ShowDialog = True Then
            MySetting = SettingWindow.mySetting
            MySetting.Save()
            If SettingWindow.SetDefault Then
                '恢复默认设置
                MyState.SetViewerDefault()
                MyState.Save()
                Me.PBYButton.PBYButtonTimes = 0
                Me.PBYButton.SetupTimes = 0
                PBYButton_Copy.PBYButtonTimes = 0
                PBYButton_Copy.SetupTimes = 0
            End If
        Else
            MySetting = oldSetting
        End If
        ApplySettings()

        Me.Opacity = 1
        SettingWindow = Nothing
    End Sub
    Private Sub Setting_ButtonSizeChanged(ByVal value As Double)
        ApplyButtonSize(value)
    End Sub
    Private Sub Setting_IsWideScreenChanged(ByVal value As Boolean)
        ApplyIsWideScreen(value)
    End Sub
    Private Sub Setting_SkinStyleChanged(ByVal value As Integer)
        ApplySkinStyle(value)
    End Sub
    ''' <summary>
    ''' The current image's turn is saved before the PBY action goes on.
    ''' </summary>
    Private Sub PBYButton_ButtonPBFB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PBYButton_Copy.ButtonPBFB_Click, PBYButton.ButtonPBFB_Click
        '保存当前相片的转向
        Me.SaveImageRoate()
    End Sub
    ''' <summary>
    ''' The open is queued at Background priority, so the window lays out and renders before the
    ''' first file is decoded; the wait cursor is cleared by NewOpenFiles.
    ''' </summary>
    Private Sub WindowMain_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        OpenFilesName = Application.FileNames

        Me.Cursor = Cursors.Wait
        Me.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New BackgroundSub(Sub() NewOpenFiles()))

        ' On a first run the web page is opened with the UI culture, and the state is saved right
        ' away so the stored date exists at the next launch even if this session ends abnormally.
        If LoadPageByJustSetup Then
            Try
                Dim uiThreadCulture As String = Thread.CurrentThread.CurrentUICulture.Name
                If uiThreadCulture.ToLower.StartsWith("zh") Then
                    System.Diagnostics.Process.Start("http://www.viewerhome.example/?Form=PBY2JustSetup" & My.Application.Info.Version.Minor.ToString & "&L=" & uiThreadCulture)
                Else
                    System.Diagnostics.Process.Start("http://www.viewerhome.example/en/?Form=PBY2JustSetup" & My.Application.Info.Version.Minor.ToString & "&L=" & uiThreadCulture)
                End If
                MyState.Save()
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Each path is tried in order with its quotes removed; the first that opens builds the folder
    ''' list, starts read-ahead when caching is on, and ends the loop. A path that throws is
    ''' skipped. Returns True only when a file was opened, and resets the cursor either way.
    ''' </summary>
    Private Function NewOpenFiles() As Boolean
        NewOpenFiles = False
        If OpenFilesName IsNot Nothing Then
            For Each FileName As String In OpenFilesName
                Dim fn As String
                Dim ImageFileInfo As FileInfo
                Try
                    fn = FileName.Replace("""", "")
                    ImageFileInfo = New FileInfo(fn)
                    If OpenFile(fn, ImageFileInfo) Then
                        '成功打开一个文件，继续后续处理
                        OpenPath(ImageFileInfo.DirectoryName)
                        NewOpenFiles = True
                        '开始后台预加载下一张
                        If MySetting.CacheImage AndAlso (Not backThread.IsAlive) Then
                            backThread = New Thread(AddressOf OpenNextImageToCache)
                            backThread.IsBackground = True
                            backThread.Start()
                        End If
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        Me.Cursor = Nothing
    End Function
    ''' <summary>
    ''' Must run after OpenFile has set OpeningFileName, because it finds that name in the new list
    ''' to set the index and title. The list is rebuilt from scratch and the index is reset to 0
    ''' before the search.
    ''' </summary>
    Private Sub OpenPath(ByVal PathName As String)
        Dim dir As New IO.DirectoryInfo(PathName)

        '打开同目录下的所有可支持的文件
        OpeningPath.Clear()
        OpeningFileIndex = 0
        For Each FileInFolder As FileInfo In dir.GetFiles
            '测试文件类型是否支持，仅支持图片和视频
            ' An empty extension is a substring of either list, so files without one are skipped.
            If FileInFolder.Extension.Length > 0 AndAlso ImageType.Contains(FileInFolder.Extension.ToLower) Then
                Dim MyImageFileInPath As New ImageFileInPath
                MyImageFileInPath.FileFullName = FileInFolder.FullName
                MyImageFileInPath.FileName = FileInFolder.Name
                MyImageFileInPath.FileExt = FileInFolder.Extension.ToLower
                MyImageFileInPath.IsImage = True
                OpeningPath.Add(MyImageFileInPath)
            ElseIf MySetting.ShowVideo AndAlso FileInFolder.Extension.Length > 0 AndAlso VideoType.Contains(FileInFolder.Extension.ToLower) Then
                Dim MyImageFileInPath As New ImageFileInPath
                MyImageFileInPath.FileFullName = FileInFolder.FullName
                MyImageFileInPath.FileName = FileInFolder.Name
                MyImageFileInPath.FileExt = FileInFolder.Extension.ToLower
                MyImageFileInPath.IsImage = False
                OpeningPath.Add(MyImageFileInPath)
            End If
        Next

        'Sort
        If OpeningPath.Count > 1 Then
            '为文件排序
            OpeningPath.SortFileName(True)
            ' Matching full paths case-insensitively finds the open file's position after sorting;
            ' the title then reads name, position out of count, and the window title.
            For i As Integer = 0 To OpeningPath.Count - 1
                If OpeningPath.Item(i).FileFullName.ToLower = OpeningFileName.ToLower Then
                    OpeningFileIndex = i
                    Me.Title = OpeningPath.Item(OpeningFileIndex).FileName & " - " & (OpeningFileIndex + 1).ToString & "/" & OpeningPath.Count.ToString & MeTitle
                End If
            Next

            ' With two or more files, both navigation sets are enabled; with a single file that is
            ' the open one, they are disabled.
            Me.ButtonNext.IsEnabled = True
            Me.ButtonPrevious.IsEnabled = True
            Me.ButtonNext_Copy.IsEnabled = True
            Me.ButtonPrevious_Copy.IsEnabled = True
        ElseIf OpeningPath(0).FileFullName = OpeningFileName Then
            '文件夹内只有一个文件，直接打开
            Me.ButtonNext.IsEnabled = False
            Me.ButtonPrevious.IsEnabled = False
            Me.ButtonNext_Copy.IsEnabled = False
            Me.ButtonPrevious_Copy.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Routes by extension to OpenImage or OpenVideo. A missing file or an unlisted extension gives
    ''' False, and an empty extension leaves the If without a Return, so the Function's default
    ''' False comes back.
    ''' </summary>
    Private Function OpenFile(ByVal FileName As String, ByRef ImageFileInfo As System.IO.FileInfo) As Boolean
        If ImageFileInfo.Exists Then
            If ImageFileInfo.Extension.Length > 0 Then
                If ImageType.Contains(ImageFileInfo.Extension.ToLower) Then
                    If OpenImage(FileName, ImageFileInfo) Then
                        Try
                            ' On the first open of a folder OpeningPath is still empty or from the
                            ' previous folder, so this can throw or be stale; OpenPath writes the
                            ' right title afterwards.
                            Me.Title = OpeningPath(OpeningFileIndex).FileName & " - " & (OpeningFileIndex + 1).ToString & "/" & OpeningPath.Count.ToString & MeTitle
                        Catch ex As Exception
                        End Try
                        Return True
                    Else
                        Return False
                    End If
                ElseIf VideoType.Contains(ImageFileInfo.Extension.ToLower) Then
                    If OpenVideo(FileName, ImageFileInfo) Then
                        Try
                            Me.Title = OpeningPath(OpeningFileIndex).FileName & " - " & (OpeningFileIndex + 1).ToString & "/" & OpeningPath.Count.ToString & MeTitle
                        Catch ex As Exception
                        End Try
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The file is read twice: one stream for a BitmapFrame that only supplies metadata, then a
    ''' second stream, kept in imageStreamSource, for the displayed BitmapImage. The orientation tag
    ''' sets the initial turn, the control state and sizes follow, and the file name is recorded
    ''' only after everything has succeeded. Any exception returns False.
    ''' </summary>
    Private Function OpenImage(ByVal FileName As String, ByRef ImageFileInfo As FileInfo) As Boolean
        OpenImage = False
        Try
            ' The previous image's stream is released before a new one is opened.
            If Not imageStreamSource Is Nothing Then
                Try
                    imageStreamSource.Close()
                    imageStreamSource.Dispose()
                Catch ex As Exception
                End Try
            End If
            'MetaData
            imageStreamSource = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' This frame is used only for its metadata; its stream is closed right after.
            Dim decoder As BitmapFrame = BitmapFrame.Create(imageStreamSource)
            Dim metadata As BitmapMetadata = decoder.Metadata
            imageStreamSource.Close()
            imageStreamSource.Dispose()
            'Image
            imageStreamSource = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' This stream stays open in the field while the image is shown.
            Dim image As New BitmapImage
            image.BeginInit()
            image.StreamSource = imageStreamSource
            image.EndInit()

            ' An image that decodes to zero width is treated as not openable, so ShowImage moves
            ' on to the next file.
            If image.Width = 0 Then
                '无效图片
                Return False
            End If

            '图片转向处理
            openingImageRoate = 0
            ' When metadata or the tag is absent, CShort(Nothing) gives 0 and no turn is applied;
            ' EXIF values 3, 6 and 8 map to 180, 90 and -90, and the other values (mirrored
            ' variants) keep 0. Any exception also means no turn.
            Try
                ' Tag 274 is the EXIF Orientation tag in the APP1 IFD.
                Dim orientation As Short = CShort(metadata.GetQuery("/app1/ifd/{ushort=274}"))
                If orientation <> 0 Then
                    Select Case orientation
                        Case 3
                            openingImageRoate = 180
                        Case 6
                            openingImageRoate = 90
                        Case 8
                            openingImageRoate = -90
                        Case Else
                    End Select
                End If
            Catch ex As Exception
                openingImageRoate = 0
            End Try

            '开始显示图片
            Image1.Source = Nothing
            ' The turn is applied directly, with no animation, before the new source is set, so
            ' the image never animates from the previous image's angle.
            ImageRoate(openingImageRoate, True)
            Image1.Source = image


            '使用滑动杆放大时的按钮状态
            Me.ZoomCheck.IsEnabled = True
            Me.ZoomControl1.IsEnabled = True
            Me.ButtonSlide.IsEnabled = True
            Me.ButtonRoateL.IsEnabled = True
            Me.ButtonRoateR.IsEnabled = True
            Me.ButtonDel.IsEnabled = True

            Me.ZoomCheck_Copy.IsEnabled = True
            Me.ZoomControl1_Copy.IsEnabled = True
            Me.ButtonSlide_Copy.IsEnabled = True
            Me.ButtonRoateL_Copy.IsEnabled = True
            Me.ButtonRoateR_Copy.IsEnabled = True
            Me.ButtonDel_Copy.IsEnabled = True

            ' A freshly opened image has no pending turn, and its pixels are taken as already
            ' matching angle 0 for RoateImageFile's difference.
            openingImageRoateChanged = False
            openingImageRoateSaved = 0

            ' Example: orientation 6 gives 90, so a 4000 by 3000 file is recorded as 3000 wide and
            ' 4000 high.
            If openingImageRoate Mod 180 = 0 Then
                openingImageWidth = image.PixelWidth
                openingImageHeight = image.PixelHeight
            Else
                openingImageWidth = image.PixelHeight
                openingImageHeight = image.PixelWidth
            End If

            'ImageMetadata
            ImageMetadata.metadata = metadata
            ImageMetadata.ImageFileInfo = ImageFileInfo
            ImageMetadata.ImageWidth = openingImageWidth
            ImageMetadata.ImageHeight = openingImageHeight
            ImageMetadata.Xdpi = image.DpiX
            ImageMetadata.Ydpi = image.DpiY
            ImageMetadata.BitsPerPixel = image.Format.BitsPerPixel
            ImageMetadata.LoadMetaValue()

            Me.ShowFrame()

            OpeningFileName = FileName
            Me.PBYButton.ImageFileName = FileName
            Me.PBYButton_Copy.ImageFileName = FileName
            ' With zooming set, ZoomCheck_Checked skips its own resize; fixImageSize is then
            ' called once, explicitly.
            zooming = True
            Me.ZoomCheck.IsChecked = True
            Me.fixImageSize()
            zooming = False
            ' Clearing the player source stops a video that was playing before this image.
            VideoPlayer.VideoSource = Nothing
            ImageBorder.Visibility = Windows.Visibility.Visible
            OpenImage = True
            Return True
        Catch ex As Exception
            OpenImage = False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Decodes the next image in the list into a BitmapImage that is then dropped, on a separate
    ''' thread; the file is read ahead of the user's next step. An empty list or a changed index
    ''' throws, and the Try turns that into a skipped read-ahead.
    ''' </summary>
    Private Sub OpenNextImageToCache()
        ' The UI thread may change the list and index meanwhile (a delete, a new folder); a read
        ' that fails because of that only skips this read-ahead.
        Try
            Dim index As Integer = GetNextImageIndex(OpeningFileIndex)
            ' A result of 0 stands both for "no image found" and for a wrap to index 0; in both
            ' cases nothing is read ahead.
            If index = 0 Then
                Exit Sub
            End If
            Dim ImageFileInfo As New FileInfo(OpeningPath.Item(index).FileFullName)
            If ImageFileInfo.Exists Then
                Dim imageStreamSource As New FileStream(OpeningPath.Item(index).FileFullName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim image As New BitmapImage
                Try
                    image.BeginInit()
                    image.StreamSource = imageStreamSource
                    image.EndInit()
                Catch ex As Exception
                End Try

                imageStreamSource.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the index of the next image after Index, wrapping past the end and skipping videos
    ''' by recursing, with StartIndex remembering where the search began. Example with [image,
    ''' video, video] and Index 0: 1 is a video, so it recurses from 1; 2 is a video, so it recurses
    ''' from 2; that wraps to 0, an image, and 0 comes back. If only videos follow, the search
    ''' reaches StartIndex and returns 0.
    ''' </summary>
    Private Function GetNextImageIndex(ByVal Index As Integer, Optional ByVal StartIndex As Integer = -1) As Integer
        If StartIndex < 0 Then StartIndex = Index
        GetNextImageIndex = Index + 1
        If GetNextImageIndex > OpeningPath.Count - 1 Then
            GetNextImageIndex = 0
        End If

        If Not OpeningPath.Item(GetNextImageIndex).IsImage Then
            If GetNextImageIndex = StartIndex Then Return 0
            Dim ChildIndex As Integer = GetNextImageIndex(GetNextImageIndex, StartIndex)
            If ChildIndex <> GetNextImageIndex Then
                GetNextImageIndex = ChildIndex
            Else
                Return 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Points the player at the file and plays it if AutoPlayVideo is set. Zoom and rotate are
    ''' disabled while slideshow and delete stay available, the image area is hidden, and the
    ''' metadata panel is loaded with zero sizes and no metadata.
    ''' </summary>
    Private Function OpenVideo(ByVal FileName As String, ByRef ImageFileInfo As System.IO.FileInfo) As Boolean
        OpenVideo = False
        'Image
        Try
            Me.VideoPlayer.VideoSource = New Uri(FileName, UriKind.RelativeOrAbsolute)
            If MySetting.AutoPlayVideo Then
                Me.VideoPlayer.PlayVideo()
            End If

            '使用滑动杆放大时的按钮状态
            Me.ZoomCheck.IsEnabled = False
            Me.ZoomControl1.IsEnabled = False
            Me.ButtonSlide.IsEnabled = True
            Me.ButtonRoateL.IsEnabled = False
            Me.ButtonRoateR.IsEnabled = False
            Me.ButtonDel.IsEnabled = True

            Me.ZoomCheck_Copy.IsEnabled = False
            Me.ZoomControl1_Copy.IsEnabled = False
            Me.ButtonSlide_Copy.IsEnabled = True
            Me.ButtonRoateL_Copy.IsEnabled = False
            Me.ButtonRoateR_Copy.IsEnabled = False
            Me.ButtonDel_Copy.IsEnabled = True

            OpeningFileName = FileName
            ImageBorder.Visibility = Windows.Visibility.Collapsed
            ImageMetadata.metadata = Nothing
            ImageMetadata.ImageFileInfo = ImageFileInfo
            ImageMetadata.ImageWidth = 0
            ImageMetadata.ImageHeight = 0
            ImageMetadata.Xdpi = 0
            ImageMetadata.Ydpi = 0
            ImageMetadata.BitsPerPixel = 0
            ImageMetadata.LoadMetaValue()

            Me.ShowFrame()
            OpenVideo = True
        Catch ex As Exception
            OpenVideo = False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' DragMove throws unless the left button is down, and the exception is swallowed; image
    ''' panning marks its own clicks handled so they never get here.
    ''' </summary>
    Private Sub WindowMain_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Try
            DragMove()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Passes the application version to the ad control once its text has loaded.
    ''' </summary>
    Private Sub OnADTextLoaded(ByVal sender As System.Object, ByVal args As System.Windows.Data.DataTransferEventArgs)
        UserControlTextAD.OnADTextLoaded(My.Application.Info.Version.ToString)
    End Sub
    ''' <summary>
    ''' Stops the video and saves any pending turn, then opens the periodic web page if it is due.
    ''' Size is stored only in the Normal state, so a maximized window keeps its last normal size;
    ''' only Maximized is remembered, and any other state is saved as Normal.
    ''' </summary>
    Private Sub WindowMain_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        VideoPlayer.VideoStop()
        SaveImageRoate()
        If LoadPageByYearDate Then
            Try
                Dim uiThreadCulture As String = Thread.CurrentThread.CurrentUICulture.Name
                If uiThreadCulture.ToLower.StartsWith("zh") Then
                    ' ButtonSize is rounded to a multiple of 4 with CInt's banker's rounding: 30
                    ' gives 7.5, then 8, then 32, while 26 gives 6.5, then 6, then 24.
                    System.Diagnostics.Process.Start("http://www.viewerhome.example/?utm_source=PBY2&utm_medium=Year&utm_content=Year&L=" & uiThreadCulture & "&utm_campaign=PBY2_SS_BS_WS_" & MySetting.SkinStyle.ToString & "_" & (CInt(MySetting.ButtonSize / 4) * 4).ToString & "_" & MySetting.IsWideScreen)
                Else
                    System.Diagnostics.Process.Start("http://www.viewerhome.example/en/?utm_source=PBY2&utm_medium=Year&utm_content=Year&L=" & uiThreadCulture & "&utm_campaign=PBY2_SS_BS_WS_" & MySetting.SkinStyle.ToString & "_" & (CInt(MySetting.ButtonSize / 4) * 4).ToString & "_" & MySetting.IsWideScreen)
                End If
                ' Storing now pushes the next periodic page at least 60 days out.
                MyState.LastHomeByYearDate = Now()
            Catch ex As Exception
            End Try
        End If
        If Me.WindowState = Windows.WindowState.Normal Then
            MyState.WindowHeight = Me.Height
            MyState.WindowWidth = Me.Width
        End If
        If Me.WindowState = Windows.WindowState.Maximized Then
            MyState.WindowState = WindowState
        Else
            MyState.WindowState = Windows.WindowState.Normal
        End If
        MyState.Volume = Me.VideoPlayer.VideoVolume
        MyState.LastadBackDate = Me.UserControlTextAD.LastadBackDate
        MyState.LastUpdateDate = Me.UserControlTextAD.LastUpdateDate
        MyState.Save()
        ' Runs when the whole days since the stored home date are a multiple of 5, which includes
        ' 0 on the day the page was just shown.
        If (Now.Date - MyState.LastHomeByYearDate.Date).Days Mod 5 = 0 Then
            MyFunctionClass.CheckTrueFB(Me.UserControlTextAD.adback)
        End If
    End Sub
    ''' <summary>
    ''' Saves any pending turn, then counts the click and shows the new count on both buttons.
    ''' </summary>
    Private Sub PBYButton_ButtonPBY_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PBYButton_Copy.ButtonPBY_click, PBYButton.ButtonPBY_click
        '保存当前相片的转向
        Me.SaveImageRoate()
        MyState.PBYTimes += 1
        Me.PBYButton.PBYButtonTimes = MyState.PBYTimes
        PBYButton_Copy.PBYButtonTimes = MyState.PBYTimes
    End Sub
    Private Sub ButtonNext_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonNext.Click, ButtonNext_Copy.Click
        ShowNext(OpeningFileIndex)
    End Sub
    Private Sub ButtonPrevious_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPrevious.Click, ButtonPrevious_Copy.Click
        ShowPrevious(OpeningFileIndex)
    End Sub
    ''' <summary>
    ''' The turn is saved before leaving the image, and the starting index is kept so ShowImage can
    ''' tell when it has gone all the way round.
    ''' </summary>
    Private Sub ShowNext(ByVal i As Integer)
        SaveImageRoate()
        OldOpenedIndex = i
        ShowImage(i, 1)
    End Sub
    ''' <summary>
    ''' Steps by AddValue with wrap-around and recurses in the same direction past files that fail
    ''' to open. Example with 3 files at index 2, going next: 0 fails, 1 fails, 2 is tried again; if
    ''' that fails too it equals OldOpenedIndex, so every control is disabled and the metadata panel
    ''' is made read-only.
    ''' </summary>
    Private Sub ShowImage(ByVal index As Integer, ByVal AddValue As Integer)
        OpeningFileIndex = index + AddValue
        If OpeningFileIndex > OpeningPath.Count - 1 Then OpeningFileIndex = 0
        If OpeningFileIndex < 0 Then OpeningFileIndex = OpeningPath.Count - 1
        Dim ImageFileInfo As New System.IO.FileInfo(OpeningPath(OpeningFileIndex).FileFullName)
        If Not OpenFile(OpeningPath(OpeningFileIndex).FileFullName, ImageFileInfo) Then
            If OldOpenedIndex <> OpeningFileIndex Then
                ShowImage(OpeningFileIndex, AddValue)
            Else
                Me.ZoomCheck.IsEnabled = False
                Me.ZoomControl1.IsEnabled = False
                Me.ButtonDel.IsEnabled = False
                Me.ButtonNext.IsEnabled = False
                Me.ButtonPrevious.IsEnabled = False
                Me.ButtonRoateL.IsEnabled = False
                Me.ButtonRoateR.IsEnabled = False
                Me.ButtonSlide.IsEnabled = False

                Me.ZoomCheck_Copy.IsEnabled = False
                Me.ZoomControl1_Copy.IsEnabled = False
                Me.ButtonDel_Copy.IsEnabled = False
                Me.ButtonNext_Copy.IsEnabled = False
                Me.ButtonPrevious_Copy.IsEnabled = False
                Me.ButtonRoateL_Copy.IsEnabled = False
                Me.ButtonRoateR_Copy.IsEnabled = False
                Me.ButtonSlide_Copy.IsEnabled = False

                VideoPlayer.VideoSource = Nothing
                Me.ImageMetadata.SetReadOnly()
            End If
        Else
            ' Read-ahead is only started on forward moves, because it always reads the image after
            ' the current one.
            If MySetting.CacheImage And (AddValue = 1) Then
                If Not backThread.IsAlive Then
                    backThread = New Thread(AddressOf OpenNextImageToCache)
                    backThread.Start()
                End If
            End If
        End If
    End Sub
    Private Sub ShowPrevious(ByVal i As Integer)
        SaveImageRoate()
        OldOpenedIndex = i
        ShowImage(i, -1)
    End Sub
    ''' <summary>
    ''' Fit mode is switched on without its handler (zooming), and the border is fitted. Width and
    ''' height are swapped to match the quarter turn, and the turn is animated. The slider is then
    ''' set to the fit scale for the new width; zooming makes the _Copy handler skip its resize.
    ''' </summary>
    Private Sub ButtonRoateL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonRoateL.Click, ButtonRoateL_Copy.Click
        openingImageRoateChanged = True
        zooming = True
        Me.ZoomCheck.IsChecked = True
        zooming = False
        fixImageSize()
        Dim temp As Integer = openingImageHeight
        openingImageHeight = openingImageWidth
        openingImageWidth = temp
        openingImageRoate += -90
        ImageRoate(openingImageRoate, False)
        zooming = True
        ' Example: an area 820 wide with no border thickness and a new width of 3000 gives log
        ' base 1.23 of 800/3000, which is about -6.39.
        ZoomControl1.ZoomValue = Math.Log((ImageArea.ActualWidth - 20 - ImageBorder.BorderThickness.Left - ImageBorder.BorderThickness.Right) / openingImageWidth, ZoomRatio)
        zooming = False
    End Sub
    ''' <summary>
    ''' Mirrors the left rotation with +90.
    ''' </summary>
    Private Sub ButtonRoateR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonRoateR.Click, ButtonRoateR_Copy.Click
        openingImageRoateChanged = True
        zooming = True
        Me.ZoomCheck.IsChecked = True
        zooming = False
        fixImageSize()
        Dim temp As Integer = openingImageHeight
        openingImageHeight = openingImageWidth
        openingImageWidth = temp
        openingImageRoate += 90
        ImageRoate(openingImageRoate, False)
        zooming = True
        ZoomControl1.ZoomValue = Math.Log((ImageArea.ActualWidth - 20 - ImageBorder.BorderThickness.Left - ImageBorder.BorderThickness.Right) / openingImageWidth, ZoomRatio)
        zooming = False
    End Sub
    ''' <summary>
    ''' Quick puts a new RotateTransform on the border at once. Otherwise a 1-second animation
    ''' drives the Angle of the RotateTransform that the Quick path installed when the image opened,
    ''' and the end angle is held after the animation ends.
    ''' </summary>
    Private Sub ImageRoate(ByVal Angle As Double, ByVal Quick As Boolean)
        If Quick Then
            ImageBorder.LayoutTransform = New RotateTransform(Angle)
        Else
            Dim imageBorderStoryboard As New Storyboard
            Dim imageBorderDoubleAnimation As New DoubleAnimation
            imageBorderDoubleAnimation.IsAdditive = False
            imageBorderDoubleAnimation.IsCumulative = False
            imageBorderDoubleAnimation.To = Angle
            If Quick Then
                imageBorderDoubleAnimation.Duration = New Duration(TimeSpan.FromMilliseconds(1))
            Else
                imageBorderDoubleAnimation.Duration = New Duration(TimeSpan.FromMilliseconds(1000))
            End If
            Storyboard.SetTargetName(imageBorderDoubleAnimation, "ImageBorder")
            Storyboard.SetTargetProperty(imageBorderDoubleAnimation, New PropertyPath("(FrameworkElement.LayoutTransform).(RotateTransform.Angle)"))
            imageBorderStoryboard.Children.Add(imageBorderDoubleAnimation)
            imageBorderStoryboard.Begin(ImageBorder)
        End If
    End Sub
#Region "保存图片"
    ''' <summary>
    ''' Used for non-JPEG files: the whole image is decoded, turned and encoded again. Only the
    ''' difference between the shown angle and the angle already written is applied, so a file is
    ''' never turned twice. Example: saved at 90 and now shown at 0 gives -90, which is a 270-degree
    ''' turn. A difference that is a multiple of 360 exits early, and the Finally still releases the
    ''' image and stream.
    ''' </summary>
    Private Sub RoateImageFile(ByVal FileExtension As String)
        Dim imageStreamSourceForChange As FileStream = Nothing
        Dim img As System.Drawing.Image = Nothing
        Try
            imageStreamSourceForChange = New FileStream(OpeningFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            img = System.Drawing.Image.FromStream(imageStreamSourceForChange)
            ' Only the turn made since the last save is applied to the pixels.
            Select Case (openingImageRoate - openingImageRoateSaved) Mod 360
                Case 90, -270
                    'Do rotation.
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
                Case 180, -180
                    'Do rotation.
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone)
                Case -90, 270
                    'Do rotation.
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone)
                Case Else
                    ' Turned back to where the file already is: nothing to write.
                    Exit Sub
            End Select
            ' The read stream is closed before the image is written over the same path.
            imageStreamSourceForChange.Close()
            ' The encoder follows the extension; any other listed type, .wdp included, is written
            ' as JPEG.
            Select Case FileExtension
                Case ".bmp"
                    img.Save(OpeningFileName, System.Drawing.Imaging.ImageFormat.Bmp)
                Case ".png"
                    img.Save(OpeningFileName, System.Drawing.Imaging.ImageFormat.Png)
                Case ".gif"
                    img.Save(OpeningFileName, System.Drawing.Imaging.ImageFormat.Gif)
                Case ".tif", ".tiff"
                    img.Save(OpeningFileName, System.Drawing.Imaging.ImageFormat.Tiff)
                Case Else
                    img.Save(OpeningFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Select
            ' Records the angle now in the pixels so the next save applies only a new turn.
            openingImageRoateSaved = openingImageRoate
            img.Dispose()
            imageStreamSourceForChange.Dispose()
        Catch ex As Exception
            ' Any failure is shown to the user in a message box, and the file's angle is not
            ' recorded as saved.
            MsgBox(ex.Message)
        Finally
            If img IsNot Nothing Then img.Dispose()
            If imageStreamSourceForChange IsNot Nothing Then imageStreamSourceForChange.Dispose()
        End Try
    End Sub
#End Region
''' <summary>
''' The display stream is closed first so the file can be opened for writing. Nothing happens unless
''' a turn is pending and the file still exists. JPEG keeps its pixels and gets an absolute
''' orientation tag; other formats are turned pixel by pixel in RoateImageFile.
''' </summary>
Private Sub SaveImageRoate()
        Try
            imageStreamSource.Close()
            imageStreamSource.Dispose()
        Catch ex As Exception
        End Try

        If openingImageRoateChanged Then
            Dim ImageFileInfo As New FileInfo(OpeningFileName)
            If ImageFileInfo.Exists Then
                Me.Cursor = Cursors.Wait

                Select Case ImageFileInfo.Extension.ToLower
                    Case ".jpg", ".jpeg"
                        Dim JpgOrientation As UInt16
                        ' VB's Mod keeps the sign of the angle, hence paired cases: -450 Mod 360
                        ' is -90, which maps to tag 8.
                        Select Case openingImageRoate Mod 360
                            Case 90, -270
                                JpgOrientation = 6
                            Case 180, -180
                                JpgOrientation = 3
                            Case -90, 270
                                JpgOrientation = 8
                            Case Else
                                ' Tag value 1 means the stored pixels are shown as they are.
                                JpgOrientation = 1
                        End Select
                        Dim imageStreamSourceForChange As FileStream = Nothing
                        Dim img As System.Drawing.Image = Nothing
                        Try
                            imageStreamSourceForChange = New FileStream(OpeningFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                            ' The decoder reads from a read-write stream so the in-place writer
                            ' can write back into the same file.
                            Dim decoder As New JpegBitmapDecoder(imageStreamSourceForChange, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                            Dim bitmapSource = decoder.Frames(0)
                            Dim metadata As InPlaceBitmapMetadataWriter = bitmapSource.CreateInPlaceBitmapMetadataWriter

                            metadata.SetQuery("/app1/ifd/{ushort=274}", JpgOrientation)

                            ' TrySave returns False when the new value cannot be written into the
                            ' file's existing metadata; the file is then saved again through
                            ' System.Drawing.
                            Dim result As Boolean = metadata.TrySave()
                            imageStreamSourceForChange.Close()
                            imageStreamSourceForChange.Dispose()
                            If Not result Then
                                '使用传统的转向方法
                                img = My.Resources.i
                                Dim propItem As System.Drawing.Imaging.PropertyItem = img.PropertyItems(0)
                                img.Dispose()
                                imageStreamSourceForChange = New FileStream(OpeningFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                                img = System.Drawing.Image.FromStream(imageStreamSourceForChange)

                                ' EXIF Orientation (0x112) is written as type 3, a 16-bit SHORT,
                                ' from the two bytes of the UInt16.
                                propItem.Id = &H112
                                propItem.Value = BitConverter.GetBytes(JpgOrientation)
                                propItem.Type = 3
                                propItem.Len = propItem.Value.Length
                                img.SetPropertyItem(propItem)
                                ' The EXIF DateTime tag (306) is written as type 2, ASCII, in its
                                ' colon-separated format with the terminating null it needs.
                                propItem.Id = &H132 '306
                                propItem.Value = System.Text.Encoding.ASCII.GetBytes(Now.ToString("yyyy:MM:dd HH:mm:ss") & vbNullChar)
                                propItem.Type = 2
                                propItem.Len = propItem.Value.Length
                                img.SetPropertyItem(propItem)

                                ' A fixed temp.jpg under the common application data folder is
                                ' used, so each fallback overwrites the same temporary file before
                                ' it is copied over the original.
                                Dim tempFileName As String = path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
                                If Not Directory.Exists(tempFileName) Then Directory.CreateDirectory(tempFileName)
                                tempFileName = path.Combine(tempFileName, "temp.jpg")
                                img.Save(tempFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                                ' The source stream is closed before File.Copy overwrites the
                                ' original file.
                                imageStreamSourceForChange.Close()
                                imageStreamSourceForChange.Dispose()
                                IO.File.Copy(tempFileName, OpeningFileName, True)
                                img.Dispose()
                            End If
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        Finally
                            If img IsNot Nothing Then img.Dispose()
                            If imageStreamSourceForChange IsNot Nothing Then imageStreamSourceForChange.Dispose()
                        End Try
                    ' The JPEG path sets an absolute tag, while this path applies a difference,
                    ' which is why openingImageRoateSaved matters only here.
                    Case Else
                        '其他文件格式使用旧的转向方法
                        RoateImageFile(ImageFileInfo.Extension.ToLower)
                End Select
                ' Written once; a later save (the slideshow, then closing) writes only a new turn.
                openingImageRoateChanged = False

                Me.Cursor = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends the shown file to the Recycle Bin through the shell and then moves on in the list.
    ''' pFrom is a list of paths each ended by a null, with one more null closing the list, which is
    ''' why a second vbNullChar is added below.
    ''' </summary>
    Private Sub ButtonDel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonDel.Click, ButtonDel_Copy.Click
        '[en]Deceleared the varibles
        Dim sFileList As String
        Dim lpFileOp As SHFILEOPSTRUCT
        Dim iRet As Integer

        Try
            imageStreamSource.Close()
            imageStreamSource.Dispose()
        Catch ex As Exception
        End Try

        '[en]Initializing the varibles
        sFileList = ""
        If IO.File.Exists(OpeningFileName) Then
            sFileList &= OpeningFileName & vbNullChar
        End If
        ' If the file is already gone there is nothing to delete, and the list is left as it is.
        If sFileList = "" Then Exit Sub

        ' A non-zero start value means that an exception before the call leaves the list
        ' untouched.
        iRet = 1

        Try
            lpFileOp = New SHFILEOPSTRUCT
            '[en]Setting the parameters
            lpFileOp.hwnd = (New System.Windows.Interop.WindowInteropHelper(Me)).Handle
            lpFileOp.wFunc = FO_DELETE
            lpFileOp.pFrom = sFileList & vbNullChar
            lpFileOp.pTo = ""
            lpFileOp.fFlags = FOF_ALLOWUNDO
            '[en]Delete it!
            iRet = SHFileOperation(lpFileOp)

            ' Only a zero return removes the entry and moves the view; the stream was closed
            ' earlier either way.
            If iRet = 0 Then
                OpeningPath.RemoveAt(OpeningFileIndex)
                If OpeningPath.Count > 0 Then
                    ' The removed slot is now taken by the following file, so showing "next" from
                    ' index - 1 lands on it. Example: 5 files, the last one (4) deleted,
                    ' ShowImage(4) exceeds Count - 1 and wraps to 0. Index - 1 wraps too, so that
                    ' after deleting file 0 the skip over files that fail to open ends at the last.
                    ShowNext((OpeningFileIndex + OpeningPath.Count - 1) Mod OpeningPath.Count)
                    ' With one file left, next and previous would only reopen it, so both
                    ' navigation sets are disabled.
                    If OpeningPath.Count = 1 Then
                        ButtonNext.IsEnabled = False
                        ButtonPrevious.IsEnabled = False
                        ButtonNext_Copy.IsEnabled = False
                        ButtonPrevious_Copy.IsEnabled = False
                    End If
                Else
                    ' The folder is now empty: every action is disabled, the image and video are
                    ' cleared and the plain window title comes back.
                    Me.ZoomCheck.IsEnabled = False
                    Me.ZoomControl1.IsEnabled = False
                    Me.ButtonSlide.IsEnabled = False
                    Me.ButtonRoateL.IsEnabled = False
                    Me.ButtonRoateR.IsEnabled = False
                    Me.ButtonDel.IsEnabled = False

                    Me.ZoomCheck_Copy.IsEnabled = False
                    Me.ZoomControl1_Copy.IsEnabled = False
                    Me.ButtonSlide_Copy.IsEnabled = False
                    Me.ButtonRoateL_Copy.IsEnabled = False
                    Me.ButtonRoateR_Copy.IsEnabled = False
                    Me.ButtonDel_Copy.IsEnabled = False

                    Me.ImageBorder.Visibility = Windows.Visibility.Collapsed
                    VideoPlayer.VideoSource = Nothing
                    Me.Title = My.Resources.UI_Text.WindowMainTitle

                End If
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Set while code itself changes the zoom check box or sliders, so their handlers do not resize
    ''' the border a second time.
    ''' </summary>
    Private zooming As Boolean
    ''' <summary>
    ''' Fit mode: the tooltip now reads as the default, the border is fitted unless the caller has
    ''' set zooming, and the twin box is checked under ZoomCheckUpdating so its handler does not
    ''' send the change back.
    ''' </summary>
    Private Sub ZoomCheck_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ZoomCheck.Checked
        Me.ZoomCheck_Copy.ToolTip = My.Resources.UI_Text.CheckZoomDefault
        Me.ZoomCheck.ToolTip = My.Resources.UI_Text.CheckZoomDefault
        If zooming = False Then
            fixImageSize()
        End If
        ZoomCheckUpdating = True
        ZoomCheck_Copy.IsChecked = True
        ZoomCheckUpdating = False
    End Sub
    ''' <summary>
    ''' Guards the main-to-_Copy sync of the check box against bouncing back.
    ''' </summary>
    Private ZoomCheckUpdating As Boolean = False
    ''' <summary>
    ''' Handles both Checked and Unchecked on the twin and forwards its state to ZoomCheck, whose
    ''' handlers do the work; a Nothing check covers events raised during XAML loading.
    ''' </summary>
    Private Sub ZoomCheck_Copy_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ZoomCheck_Copy.Checked, ZoomCheck_Copy.Unchecked
        If ZoomCheckUpdating = False Then
            If Not ZoomCheck Is Nothing Then
                ZoomCheck.IsChecked = ZoomCheck_Copy.IsChecked
            End If
        End If
    End Sub
    ''' <summary>
    ''' Auto size with 10-pixel margins, centered, lets layout fit the image inside ImageArea. The
    ''' slider is then moved to the matching scale, where the 20 is the two 10-pixel margins;
    ''' zooming keeps the _Copy handler from resizing again. An exception while setting the value is
    ''' ignored.
    ''' </summary>
    Private Sub fixImageSize()
        If Not ImageBorder Is Nothing Then
            ImageBorder.BeginInit()
            ImageBorder.Width = SizeAuto
            ImageBorder.Height = SizeAuto
            ImageBorder.Margin = New Thickness(10, 10, 10, 10)
            ImageBorder.HorizontalAlignment = HorizontalAlignment.Center
            ImageBorder.VerticalAlignment = VerticalAlignment.Center
            ImageBorder.EndInit()
            zooming = True
            Try
                ZoomControl1_Copy.ZoomValue = Math.Log((ImageArea.ActualWidth - 20 - ImageBorder.BorderThickness.Left - ImageBorder.BorderThickness.Right) / openingImageWidth, ZoomRatio)
            Catch ex As Exception
            End Try
            zooming = False
        End If
    End Sub
    ''' <summary>
    ''' NaN is WPF's Auto value for Width and Height.
    ''' </summary>
    Private Const SizeAuto As Double = Double.NaN
    ''' <summary>
    ''' Actual-pixels mode: the border is sized to the pixel size plus its thickness and centered
    ''' with margins that go negative when it is larger than the area. Example: an 800 by 600 area
    ''' and a 1600 by 1200 image give margins of -400 and -300, so the image overflows and can be
    ''' panned.
    ''' </summary>
    Private Sub ZoomCheck_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ZoomCheck.Unchecked
        Me.ZoomCheck_Copy.ToolTip = My.Resources.UI_Text.CheckZoomIn
        Me.ZoomCheck.ToolTip = My.Resources.UI_Text.CheckZoomIn
        ZoomCheckUpdating = True
        ZoomCheck_Copy.IsChecked = False
        ZoomCheckUpdating = False
        If zooming = False Then
            ImageBorder.BeginInit()
            ' For a quarter turn the border's own Width and Height are the size before the turn,
            ' since LayoutTransform rotates it afterwards. With a 4000 by 3000 file turned 90
            ' (width 3000, height 4000), the border is 4000 wide and 3000 high and shows 3000 wide
            ' once turned.
            If (openingImageRoate Mod 180) = 0 Then
                ImageBorder.Width = openingImageWidth + ImageBorder.BorderThickness.Left + ImageBorder.BorderThickness.Right
                ImageBorder.Height = openingImageHeight + ImageBorder.BorderThickness.Top + ImageBorder.BorderThickness.Bottom
                Dim Hmargin As Double = (ImageArea.ActualWidth - ImageBorder.Width) / 2
                Dim Vmargin As Double = (ImageArea.ActualHeight - ImageBorder.Height) / 2
                ImageBorder.Margin = New Thickness(Hmargin, Vmargin, Hmargin, Vmargin)
            Else
                ImageBorder.Height = openingImageWidth + ImageBorder.BorderThickness.Left + ImageBorder.BorderThickness.Right
                ImageBorder.Width = openingImageHeight + ImageBorder.BorderThickness.Top + ImageBorder.BorderThickness.Bottom
                Dim Hmargin As Double = (ImageArea.ActualWidth - ImageBorder.Height) / 2
                Dim Vmargin As Double = (ImageArea.ActualHeight - ImageBorder.Width) / 2
                ImageBorder.Margin = New Thickness(Hmargin, Vmargin, Hmargin, Vmargin)
            End If
            ImageBorder.HorizontalAlignment = HorizontalAlignment.Stretch
            ImageBorder.VerticalAlignment = VerticalAlignment.Stretch
            ImageBorder.EndInit()
            zooming = True
            Try
                ' The slider is moved to the scale implied by the new border width, with zooming
                ' set so this does not resize the border again.
                ZoomControl1_Copy.ZoomValue = Math.Log((ImageBorder.Width - ImageBorder.BorderThickness.Left - ImageBorder.BorderThickness.Right) / openingImageWidth, ZoomRatio)
            Catch ex As Exception
            End Try
            zooming = False
        End If
    End Sub
    ''' <summary>
    ''' Pan state: set on a press over a pannable image and cleared on release; the start point is
    ''' in Image1's own coordinates.
    ''' </summary>
    Private DoMoveImage As Boolean = False
    Private MoveImageStartPoint As Point
    Private Sub Image1_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image1.MouseLeftButtonDown
        ' ImageBorder_SizeChanged sets the ScrollAll cursor only when the image is larger than the
        ' area, so it doubles as the "pannable" flag.
        If Image1.Cursor Is Cursors.ScrollAll Then
            DoMoveImage = True
            MoveImageStartPoint = e.GetPosition(sender)
            ' Marking the press handled keeps the window's MouseLeftButtonDown handler, and its
            ' DragMove, from moving the window.
            e.Handled = True
        End If
    End Sub
    Private Sub Image1_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Image1.MouseLeftButtonUp
        DoMoveImage = False
    End Sub

    ''' <summary>
    ''' In manual zoom (Stretch alignment) the border is centered again in the new area and the pan
    ''' cursor is decided again. In fit mode layout refits the image, and only the slider is moved
    ''' to the new fit scale, using the dimension that is horizontal after the turn.
    ''' </summary>
    Private Sub ImageArea_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles ImageArea.SizeChanged
        If ImageBorder.HorizontalAlignment = HorizontalAlignment.Stretch Then
            '处于全屏状态
            If (openingImageRoate Mod 180) = 0 Then
                Dim Hmargin As Double = (ImageArea.ActualWidth - ImageBorder.Width) / 2
                Dim Vmargin As Double = (ImageArea.ActualHeight - ImageBorder.Height) / 2
                ImageBorder.Margin = New Thickness(Hmargin, Vmargin, Hmargin, Vmargin)
            Else
                Dim Hmargin As Double = (ImageArea.ActualWidth - ImageBorder.Height) / 2
                Dim Vmargin As Double = (ImageArea.ActualHeight - ImageBorder.Width) / 2
                ImageBorder.Margin = New Thickness(Hmargin, Vmargin, Hmargin, Vmargin)
            End If
            ImageBorder_SizeChanged(Nothing, Nothing)
        Else
            zooming = True
            Try
                If (openingImageRoate Mod 180) = 0 Then
                    ZoomControl1_Copy.ZoomValue = Math.Log((ImageArea.ActualWidth - 20 - ImageBorder.BorderThickness.Left - ImageBorder.BorderThickness.Right) / openingImageWidth, ZoomRatio)
                Else
                    ZoomControl1_Copy.ZoomValue = Math.Log((ImageArea.ActualWidth - 20 - ImageBorder.BorderThickness.Left - ImageBorder.BorderThickness.Right) / openingImageHeight, ZoomRatio)
                End If
            Catch ex As Exception
            End Try
            zooming = False
        End If
    End Sub
    ''' <summary>
    ''' A margin of exactly 10 on a side marks the fit-mode margin and is subtracted from the space
    ''' available, while manual-zoom margins count as 0. The 0.1 allows for layout rounding. The pan
    ''' cursor is shown when the border, with its turn taken into account, is larger than that space
    ''' on either axis.
    ''' </summary>
    Private Sub ImageBorder_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles ImageBorder.SizeChanged
        Dim BottomMargin As Double
        Dim RightMargin As Double
        Dim TopMargin As Double
        Dim LeftMargin As Double
        With ImageBorder.Margin
            If .Left = 10 Then
                LeftMargin = 10
            End If
            If .Right = 10 Then
                RightMargin = 10
            End If
            If .Top = 10 Then
                TopMargin = 10
            End If
            If .Bottom = 10 Then
                BottomMargin = 10
            End If
        End With
        If (openingImageRoate Mod 180) = 0 Then
            If ImageBorder.ActualWidth <= ImageArea.ActualWidth - LeftMargin - RightMargin + 0.1 And ImageBorder.ActualHeight <= ImageArea.ActualHeight - TopMargin - BottomMargin + 0.1 Then
                Image1.Cursor = Nothing
            Else
                Image1.Cursor = Cursors.ScrollAll
            End If
        Else
            If ImageBorder.ActualHeight <= ImageArea.ActualWidth - LeftMargin - RightMargin + 0.1 And ImageBorder.ActualWidth <= ImageArea.ActualHeight - TopMargin - BottomMargin + 0.1 Then
                Image1.Cursor = Nothing
            Else
                Image1.Cursor = Cursors.ScrollAll
            End If
        End If
    End Sub

    ''' <summary>
    ''' A standard wheel notch of 120 changes the value by 0.667, so rolling forward multiplies the
    ''' scale by about 0.87 and zooms out.
    ''' </summary>
    Private Sub Image1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Image1.MouseWheel
        Try
            ZoomControl1_Copy.ZoomValue = ZoomControl1_Copy.ZoomValue - e.Delta / 180
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Because pt is measured in Image1's coordinates, which move with the margins, its difference
    ''' from the grab point is the drag not yet applied, and the start point never needs resetting.
    ''' Each turn maps that difference onto the screen axes, and an axis where the image fits keeps
    ''' margins of 0.
    ''' </summary>
    Private Sub Image1_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Image1.PreviewMouseMove
        If DoMoveImage And e.LeftButton = Input.MouseButtonState.Pressed And Image1.Cursor Is Cursors.ScrollAll Then
            Dim pt As Point = e.GetPosition(sender)
            Dim Lm, Rm, Tm, Bm As Double
            Select Case openingImageRoate Mod 360
                Case 0
                    If ImageBorder.ActualWidth <= ImageArea.ActualWidth Then
                        Lm = 0
                        Rm = 0
                    Else
                        Lm = ImageBorder.Margin.Left + pt.X - MoveImageStartPoint.X
                        Rm = ImageBorder.Margin.Right + MoveImageStartPoint.X - pt.X
                    End If
                    If ImageBorder.ActualHeight <= ImageArea.ActualHeight Then
                        Tm = 0
                        Bm = 0
                    Else
                        Tm = ImageBorder.Margin.Top + pt.Y - MoveImageStartPoint.Y
                        Bm = ImageBorder.Margin.Bottom + MoveImageStartPoint.Y - pt.Y
                    End If
                Case 90, -270
                    If ImageBorder.ActualHeight <= ImageArea.ActualWidth Then
                        Lm = 0
                        Rm = 0
                    Else
                        Lm = ImageBorder.Margin.Left - pt.Y + MoveImageStartPoint.Y
                        Rm = ImageBorder.Margin.Right - MoveImageStartPoint.Y + pt.Y
                    End If
                    If ImageBorder.ActualWidth <= ImageArea.ActualHeight Then
                        Tm = 0
                        Bm = 0
                    Else
                        Tm = ImageBorder.Margin.Top + pt.X - MoveImageStartPoint.X
                        Bm = ImageBorder.Margin.Bottom + MoveImageStartPoint.X - pt.X
                    End If
                Case 180, -180
                    If ImageBorder.ActualWidth <= ImageArea.ActualWidth Then
                        Lm = 0
                        Rm = 0
                    Else
                        Lm = ImageBorder.Margin.Left + MoveImageStartPoint.X - pt.X
                        Rm = ImageBorder.Margin.Right - MoveImageStartPoint.X + pt.X
                    End If
                    If ImageBorder.ActualHeight <= ImageArea.ActualHeight Then
                        Tm = 0
                        Bm = 0
                    Else
                        Tm = ImageBorder.Margin.Top - pt.Y + MoveImageStartPoint.Y
                        Bm = ImageBorder.Margin.Bottom - MoveImageStartPoint.Y + pt.Y
                    End If
                Case 270, -90
                    If ImageBorder.ActualHeight <= ImageArea.ActualWidth Then
                        Lm = 0
                        Rm = 0
                    Else
                        Lm = ImageBorder.Margin.Left + pt.Y - MoveImageStartPoint.Y
                        Rm = ImageBorder.Margin.Right + MoveImageStartPoint.Y - pt.Y
                    End If
                    If ImageBorder.ActualWidth <= ImageArea.ActualHeight Then
                        Tm = 0
                        Bm = 0
                    Else
                        Tm = ImageBorder.Margin.Top - pt.X + MoveImageStartPoint.X
                        Bm = ImageBorder.Margin.Bottom - MoveImageStartPoint.X + pt.X
                    End If
            End Select
            ' A positive margin would pull an edge inside the area, so the excess goes to the
            ' opposite side and the sum stays the same. Example: margins -100 and -100 dragged 150
            ' to the right give 50 and -250, which become 0 and -200.
            If Lm > 0 Then
                Rm += Lm
                Lm = 0
            End If
            If Rm > 0 Then
                Lm += Rm
                Rm = 0
            End If

            If Tm > 0 Then
                Bm += Tm
                Tm = 0
            End If
            If Bm > 0 Then
                Tm += Bm
                Bm = 0
            End If
            ImageBorder.Margin = New Thickness(Lm, Tm, Rm, Bm)
        End If
    End Sub
    ''' <summary>
    ''' Guards the _Copy-to-main slider sync against bouncing back.
    ''' </summary>
    Private ZoomControlValueUpdating As Boolean
    ''' <summary>
    ''' The main slider only forwards its value; the _Copy slider's handler does the resizing.
    ''' </summary>
    Private Sub ZoomControl1_ZoomValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles ZoomControl1.ZoomValueChanged
        If ZoomControlValueUpdating = False Then
            ZoomControl1_Copy.ZoomValue = ZoomControl1.ZoomValue
        End If
    End Sub
    ''' <summary>
    ''' Unless code has set zooming, a slider change leaves fit mode (its uncheck runs under
    ''' zooming, so no actual-pixels resize follows) and sizes the border to pixels times scale,
    ''' centered. The value is always copied back to the main slider under ZoomControlValueUpdating.
    ''' </summary>
    Private Sub ZoomControl1_Copy_ZoomValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles ZoomControl1_Copy.ZoomValueChanged
        If zooming = False Then
            zooming = True
            Me.ZoomCheck.IsChecked = False
            zooming = False
            ' The scale is ZoomRatio raised to the slider value: 0 gives 1 (actual pixels), 2
            ' gives about 1.51 and -6.39 gives about 0.27.
            Dim scale As Double = ZoomRatio ^ ZoomControl1_Copy.ZoomValue
            ImageBorder.BeginInit()
            If (openingImageRoate Mod 180) = 0 Then
                ImageBorder.Width = openingImageWidth * scale + ImageBorder.BorderThickness.Left + ImageBorder.BorderThickness.Right
                ImageBorder.Height = openingImageHeight * scale + ImageBorder.BorderThickness.Top + ImageBorder.BorderThickness.Bottom
                Dim Hmargin As Double = (ImageArea.ActualWidth - ImageBorder.Width) / 2
                Dim Vmargin As Double = (ImageArea.ActualHeight - ImageBorder.Height) / 2
                ImageBorder.Margin = New Thickness(Hmargin, Vmargin, Hmargin, Vmargin)
            Else
                ImageBorder.Height = openingImageWidth * scale + ImageBorder.BorderThickness.Left + ImageBorder.BorderThickness.Right
                ImageBorder.Width = openingImageHeight * scale + ImageBorder.BorderThickness.Top + ImageBorder.BorderThickness.Bottom
                Dim Hmargin As Double = (ImageArea.ActualWidth - ImageBorder.Height) / 2
                Dim Vmargin As Double = (ImageArea.ActualHeight - ImageBorder.Width) / 2
                ImageBorder.Margin = New Thickness(Hmargin, Vmargin, Hmargin, Vmargin)
            End If
            ImageBorder.HorizontalAlignment = HorizontalAlignment.Stretch
            ImageBorder.VerticalAlignment = VerticalAlignment.Stretch
            ImageBorder.EndInit()
        End If
        ZoomControlValueUpdating = True
        ZoomControl1.ZoomValue = ZoomControl1_Copy.ZoomValue
        ZoomControlValueUpdating = False
    End Sub
    ''' <summary>
    ''' The Copy effect is offered as soon as any dropped path has a listed image or video
    ''' extension; otherwise the drop is refused.
    ''' </summary>
    Private Sub WindowMain_DragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            Dim ValidFile As Boolean = False
            Dim filelist() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            For i As Integer = 0 To filelist.Length - 1 Step 1
                Dim FileInfo As New System.IO.FileInfo(filelist(i))
                If ImageType.Contains(FileInfo.Extension.ToLower) Then
                    ValidFile = True
                    Exit For
                End If
                If VideoType.Contains(FileInfo.Extension.ToLower) Then
                    ValidFile = True
                    Exit For
                End If
            Next
            If ValidFile Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
    End Sub
    ''' <summary>
    ''' The dropped paths replace the pending list and are opened later at Background priority, the
    ''' same way as at startup.
    ''' </summary>
    Private Sub WindowMain_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.Drop
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            Dim filelist() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())

            OpenFilesName = filelist

            Me.Cursor = Cursors.Wait
            Me.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Background, New BackgroundSub(Sub() NewOpenFiles()))
        End If
    End Sub
    ''' <summary>
    ''' A right click acts as next, but only while next is enabled.
    ''' </summary>
    Private Sub ImageArea_MouseRightButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ImageArea.MouseRightButtonDown
        If ButtonNext.IsEnabled Then
            ShowNext(OpeningFileIndex)
        End If
    End Sub
    ''' <summary>
    ''' Keys are ignored while the metadata editor has focus, so typing there does not navigate.
    ''' Each action is allowed only when its button is enabled, so the keyboard never does something
    ''' the toolbar would refuse.
    ''' </summary>
    Private Sub WindowMain_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If Not (Me.ImageMetadata.IsEditFocused) Then
            Select Case e.Key
                Case Key.Down, Key.Right, Key.Space, Key.MediaNextTrack, Key.PageDown
                    If Me.ButtonNext.IsEnabled Then
                        ShowNext(OpeningFileIndex)
                    End If
                Case Key.Up, Key.Left, Key.Back, Key.MediaPreviousTrack, Key.PageUp
                    If ButtonPrevious.IsEnabled Then
                        ShowPrevious(OpeningFileIndex)
                    End If
                Case Key.Delete
                    If ButtonDel.IsEnabled Then
                        ButtonDel_Click(Nothing, Nothing)
                    End If
                Case Key.MediaPlayPause, Key.Enter, Key.Play
                    If ButtonSlide.IsEnabled Then
                        ShowSlide()
                    End If
                Case Key.E
                    '[EV]Easy Viewer模式
                    Me.PBYButton.PBY_Click(Nothing, Nothing)
                Case Key.Add
                    ' Plus and minus step the exponent by one, which multiplies or divides the
                    ' scale by 1.23.
                    Me.ZoomControl1.ZoomValue += 1
                Case Key.Subtract
                    Me.ZoomControl1.ZoomValue -= 1
                Case Else
            End Select
        End If
    End Sub
    Private Sub WindowMain_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown
    End Sub
    Private Sub ButtonSlide_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonSlide.Click, ButtonSlide_Copy.Click
        ShowSlide()
    End Sub
    ''' <summary>
    ''' Saves any pending turn and stops the video, then runs the slideshow as a modal window
    ''' starting at the current file. The fill-screen choice is kept for next time, and the side
    ''' frame is offered a refresh afterwards.
    ''' </summary>
    Private Sub ShowSlide()
        SaveImageRoate()
        VideoPlayer.VideoStop()
        Dim SlideWindow As New WindowSlide
        SlideWindow.Icon = Me.Icon
        SlideWindow.Owner = Me
        SlideWindow.ApplySkinStyle(MySetting.SkinStyle)
        SlideWindow.NewOpenFile(OpeningFileName, MySetting.ShowVideo, MySetting.AutoPlayVideo, MySetting.ShowTitleInSlide, MyState.IsFillScreen) '进入幻灯片
        SlideWindow.ShowDialog()
        MyState.IsFillScreen = SlideWindow.FillScreen.IsChecked
        SlideWindow = Nothing
        Me.ShowFrame()
    End Sub
    ''' <summary>
    ''' Shows the About window modally with the version and dims this window until it closes.
    ''' </summary>
    Private Sub PBYButton_ButtonAbout_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PBYButton_Copy.ButtonAbout_click, PBYButton.ButtonAbout_click
        Dim AboutWindow As New WindowAbout(My.Application.Info.Version.ToString)
        AboutWindow.Icon = Me.Icon
        AboutWindow.Owner = Me
        Me.Opacity = 0.7
        AboutWindow.ShowDialog()
        Me.Opacity = 1
        AboutWindow = Nothing
    End Sub
#Region "ShowFrame"
    ''' <summary>
    ''' The metadata panel's width depends on CtrlBar2 and Frame, so it is recomputed whenever
    ''' either one changes.
    ''' </summary>
    Private Sub CtrlBar2_IsVisibleChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles CtrlBar2.IsVisibleChanged
        SetImageMetadata_Width()
    End Sub

    Private Sub CtrlBar2_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles CtrlBar2.SizeChanged
        SetImageMetadata_Width()
    End Sub

    Private Sub Frame_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Frame.SizeChanged
        SetImageMetadata_Width()
    End Sub
    ''' <summary>
    ''' The width is the largest of 200, the visible control bar's outer width minus the panel's
    ''' side margins, and Frame's set Width.
    ''' </summary>
    Private Sub SetImageMetadata_Width()
        Dim w As Double = 200
        If CtrlBar2.Visibility = Windows.Visibility.Visible Then
            If CtrlBar2.ActualWidth + CtrlBar2.Margin.Left + CtrlBar2.Margin.Right - ImageMetadata.Margin.Left - ImageMetadata.Margin.Right > w Then
                w = CtrlBar2.ActualWidth + CtrlBar2.Margin.Left + CtrlBar2.Margin.Right - ImageMetadata.Margin.Left - ImageMetadata.Margin.Right
            End If
        End If
        If Frame.Width > w Then
            w = Frame.Width
        End If
        ImageMetadata.Width = w
    End Sub
    ''' <summary>
    ''' Navigation failures are marked handled so they do not surface as exceptions.
    ''' </summary>
    Private Sub Frame_NavigationFailed(sender As Object, e As System.Windows.Navigation.NavigationFailedEventArgs) Handles Frame.NavigationFailed
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Starts a day in the past so the first ShowFrame call navigates straight away.
    ''' </summary>
    Private LastFrameTime As Date = Now().AddDays(-1)
    ''' <summary>
    ''' At most one navigation per 40 seconds: images opened within 40 seconds of the last
    ''' navigation leave the frame as it is.
    ''' </summary>
    Private Sub ShowFrame()
        If LastFrameTime.AddSeconds(40) < Now() Then
            ShowFrameBack()
            LastFrameTime = Now()
        End If
    End Sub
    ''' <summary>
    ''' Builds the page address from the camera maker and model, trimmed, upper-cased and
    ''' URL-encoded, plus the UI culture. If reading them throws, the address without a query is
    ''' used. The same address is refreshed instead of navigated, and navigation errors are ignored.
    ''' </summary>
    Private Sub ShowFrameBack()
        Dim uri As String
        Try
            uri = "http://www.viewerhome.example/pbyframe.htm?m=" & System.Web.HttpUtility.UrlEncode(ImageMetadata.CameraManufacturer.Trim.ToUpper) & "&c=" & System.Web.HttpUtility.UrlEncode(ImageMetadata.CameraModel.Trim.ToUpper) & "&L=" & Thread.CurrentThread.CurrentUICulture.Name
        Catch ex As Exception
            uri = "http://www.viewerhome.example/pbyframe.htm"
        End Try
        Try
            If Me.Frame.Source Is Nothing Then
                Me.Frame.Navigate(New Uri(uri))
            ElseIf Me.Frame.Source.ToString = uri Then
                Me.Frame.Refresh()
            Else
                Me.Frame.Navigate(New Uri(uri))
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Closes the display stream before the metadata panel writes to the file.
    ''' </summary>
    Private Sub ImageMetadata_Metadata_Saving(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImageMetadata.Metadata_Saving
        Try
            imageStreamSource.Close()
            imageStreamSource.Dispose()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' One listed file: display name, full path, lower-cased extension and whether it is an image
    ''' or a video.
    ''' </summary>
    Friend Class ImageFileInPath
        Friend FileName As String
        Friend FileFullName As String
        Friend FileExt As String
        Friend IsImage As Boolean
    End Class
    Friend Class FileListInPath
        Inherits ObjectModel.ObservableCollection(Of ImageFileInPath)

        ''' <summary>
        ''' For each position, any later entry that compares smaller (or larger when A2Z is False)
        ''' is moved into that position, so the position ends up holding the extreme of the rest and
        ''' the list ends sorted. The comparison is VB's string operator, so the order follows the
        ''' project's Option Compare setting.
        ''' </summary>
        Public Sub SortFileName(ByVal A2Z As Boolean)
            For i As Integer = 0 To Me.Count - 2
                For j As Integer = i + 1 To Me.Count - 1
                    If A2Z Then
                        If Me.Item(i).FileName > Me.Item(j).FileName Then
                            Me.MoveItem(j, i)
                        End If
                    Else
                        If Me.Item(i).FileName < Me.Item(j).FileName Then
                            Me.MoveItem(j, i)
                        End If
                    End If
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Parameterless delegate that wraps the lambdas queued with Dispatcher.BeginInvoke.
    ''' </summary>
    Private delegate Sub BackgroundSub()

    ''' <summary>
    ''' Sequential Unicode layout with the fields in the order SHFileOperationW expects, matching
    ''' the Unicode declaration above.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure SHFILEOPSTRUCT
        Public hwnd As IntPtr
        Public wFunc As Integer
        Public pFrom As String
        Public pTo As String
        Public fFlags As Integer
        Public fAnyOperationsAborted As Integer
        Public hNameMappings As Integer
        Public lpszProgressTitle As String
    End Structure
End Class
End Namespace
