' Runs a full-window slideshow of the image files, and optionally the video files, found in the
' folder of one opened file, with a control bar that slides in on mouse movement. NewOpenFile is
' the entry point: it stores the options, lets OpenPath collect and sort the folder's matching
' files into OpeningPath and find the opened file's position, then opens it through OpenFile,
' which routes to OpenImage or OpenVideo by extension. Keys, buttons, TimerPlayer ticks and the
' end of a video all step through ShowNext or ShowPrevious into ShowImage, which wraps the index
' and skips files that fail to open. Timer1 hides the bar and cursor after the pointer stops
' moving. OpeningFileIndex, OldOpenedIndex and VideoPlaying are the state these paths share.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports System.IO
Namespace DrasaRix
Public Class WindowSlide
    ''' <summary>
    ''' One-shot timer for hiding the bar: its tick disables it again, and each mouse move that
    ''' changes position enables it.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' Advances the slideshow each interval while running; started when ButtonPlay is checked,
    ''' stopped on manual steps and while an auto-played video runs.
    ''' </summary>
    Friend WithEvents TimerPlayer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Keeps MouseMove from restarting the show animation on every move while the bar is already
    ''' up.
    ''' </summary>
    Private ToolBarShowing As Boolean = False
    ''' <summary>
    ''' Last pointer position, so move events reporting the same position are ignored.
    ''' </summary>
    Private MouseX As Integer
    Private MouseY As Integer
    ''' <summary>
    ''' Path of the file now shown; OpenPath uses it to find the start index, and each successful
    ''' open updates it.
    ''' </summary>
    Private OpeningFileName As String = ""
    ''' <summary>
    ''' Position in OpeningPath of the current file; stays 0 when the folder holds fewer than two
    ''' files.
    ''' </summary>
    Private OpeningFileIndex As Integer = 0
    Private myAutoPlayVideo As Boolean
    Private myShowTitleInSlide As Boolean
    Private OpeningPath As New WindowMain.FileListInPath
    Private imageStreamSource As FileStream
    ''' <summary>
    ''' Index at which the current navigation started; ShowImage stops skipping failed files once it
    ''' wraps back to it.
    ''' </summary>
    Private OldOpenedIndex As Int32
    ''' <summary>
    ''' Set while an auto-played video runs, so ShowNext and ShowPrevious leave TimerPlayer off and
    ''' MediaEnded drives the next step.
    ''' </summary>
    Private VideoPlaying As Boolean = False
    Public Sub New()
        InitializeComponent()
        ButtonExit.Content = My.Resources.UI_Text.WindowSlideExit
        Me.Title = My.Resources.UI_Text.WindowMainTitle
        Timer1 = New System.Windows.Forms.Timer
        ' Intervals are in milliseconds: 2.5 s before the bar hides, 5.5 s per slide.
        Timer1.Interval = 2500
        TimerPlayer = New System.Windows.Forms.Timer
        TimerPlayer.Interval = 5500
    End Sub

    ''' <summary>
    ''' Replaces the window's whole resource dictionary with the chosen skin's XAML; any load
    ''' failure falls back to the default dictionary.
    ''' </summary>
    Friend Sub ApplySkinStyle(ByVal SkinStyle As MyFunctionClass.mySetting.SkinStyles)
        Try
            Me.Resources = Application.LoadComponent(New Uri(MyFunctionClass.mySetting.GetSkinStyleName(SkinStyle) & ".xaml", UriKind.Relative))
        Catch ex As Exception
            Me.Resources = Application.LoadComponent(New Uri("ResourceDictionaryDefault.xaml", UriKind.Relative))
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Hides only a bar that is at least partly raised and whose opacity is below 0.7;
        ' otherwise the bar stays until the next move re-arms the timer.
        If CtrlBar.Margin.Bottom > 0 And CtrlBar.Opacity < 0.7 Then
            HideToolBar()
        End If
        ' Disabling makes the timer one-shot; the next mouse move enables it again.
        Timer1.Enabled = False
    End Sub

    Private Sub WindowSlide_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The stream is Nothing until an image has opened, so closing it can throw; the empty
        ' catch lets shutdown continue to the timers.
        Try
            imageStreamSource.Close()
            imageStreamSource.Dispose()
        Catch ex As Exception
        End Try
        TimerPlayer.Stop()
        TimerPlayer.Dispose()
        Timer1.Stop()
        Timer1.Dispose()
    End Sub

    Private Sub WindowSlide_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            ' Stopping TimerPlayer before stepping lets ShowNext restart it, so a manual step gets
            ' a full interval before the next automatic one.
            Case Key.Space, Key.Right, Key.MediaNextTrack, Key.Next, Key.Down
                If ButtonNext.IsEnabled = True Then
                    TimerPlayer.Stop()
                    ShowNext(OpeningFileIndex)
                End If
            Case Key.Back, Key.Left, Key.MediaPreviousTrack, Key.Prior, Key.Up
                If ButtonPrevious.IsEnabled = True Then
                    TimerPlayer.Stop()
                    ShowPrevious(OpeningFileIndex)
                End If
            ' Setting IsChecked raises Checked, which starts TimerPlayer; if it is already checked
            ' nothing changes.
            Case Key.Enter, Key.MediaPlayPause
                ButtonPlay.IsChecked = True
            Case Key.MediaStop
                ButtonPlay.IsChecked = False
        End Select
    End Sub

    Private Sub WindowSlide_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' When playback is already on at load, the bar hides by itself 2.5 s later even if the
        ' mouse never moves.
        If ButtonPlay.IsChecked Then
            Timer1.Enabled = True
            Timer1.Start()
        End If
    End Sub

    Private Sub WindowSlide_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        Dim MousePoint As Windows.Point = e.GetPosition(Me)
        If MouseX = MousePoint.X And MouseY = MousePoint.Y Then
            Exit Sub
        Else
            ' The bar counts as hidden while its bottom margin is 10 or less; shown it animates to
            ' 25, hidden to -46.
            If CtrlBar.Margin.Bottom <= 10 And ToolBarShowing = False Then
                ShowToolBar()
            End If

            Timer1.Enabled = True
            MouseX = MousePoint.X
            MouseY = MousePoint.Y
        End If
    End Sub

    Private Sub ShowToolBar()
        Me.Cursor = Cursors.Arrow
        ToolBarShowing = True
        ToolBarAnimation(25)
    End Sub

    Private Sub HideToolBar()
        Me.Cursor = Cursors.None
        ToolBarShowing = False
        ToolBarAnimation(-46)

    End Sub

    ''' <summary>
    ''' No From value is set, so the margin animates from its current value and a reversal halfway
    ''' through continues smoothly; only the bottom edge is nonzero in the target.
    ''' </summary>
    Private Sub ToolBarAnimation(ByVal ToValue As Double)
        Dim sb As New Storyboard
        Dim MarginAnimation As New ThicknessAnimation
        With MarginAnimation
            .To = New Thickness(0, 0, 0, ToValue)
            .Duration = New Duration(TimeSpan.FromMilliseconds(400))
        End With
        Storyboard.SetTargetName(MarginAnimation, "CtrlBar")
        Storyboard.SetTargetProperty(MarginAnimation, New PropertyPath("(FrameworkElement.Margin)"))
        sb.Children.Add(MarginAnimation)
        ' Beginning on CtrlBar resolves the target name in CtrlBar's name scope.
        sb.Begin(CtrlBar)
    End Sub

    ''' <summary>
    ''' Options are stored before OpenPath because OpenPath reads OpeningFileName. Checking
    ''' ButtonPlay fires Checked and starts TimerPlayer, so when the first file is an auto-playing
    ''' video the timer is stopped again and the advance waits for MediaEnded.
    ''' </summary>
    Friend Sub NewOpenFile(ByVal FileName As String, ByVal ShowVideo As Boolean, ByVal AutoPlayVideo As Boolean, ByVal ShowTitleInSlide As Boolean, ByVal IsFillScreen As Boolean)
        OpeningFileName = FileName
        myAutoPlayVideo = AutoPlayVideo
        myShowTitleInSlide = ShowTitleInSlide
        FillScreen.IsChecked = IsFillScreen
        SetFillScreen()
        ' Only the opened file's own directory is scanned, not subfolders.
        OpenPath(New FileInfo(FileName).Directory, ShowVideo)
        If OpeningPath.Count > 0 Then
            If Not OpenFile(OpeningPath(OpeningFileIndex).FileFullName, OpeningPath(OpeningFileIndex).FileExt) Then
                Image1.Visibility = Visibility.Hidden
            Else
                If ButtonPlay.IsEnabled = True Then
                    ButtonPlay.IsChecked = True
                    If VideoPlayer.Visibility = Visibility.Visible And myAutoPlayVideo = True Then
                        TimerPlayer.Stop()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub OpenPath(ByVal Path As DirectoryInfo, ByVal ShowVideo As Boolean)
        For Each FileInFolder As FileInfo In Path.GetFiles
            ' Contains tests the extension as a substring of the whole list, so a match needs its
            ' text somewhere in the list, not a whole entry. An empty extension is a substring of
            ' any list, so files without one are skipped.
            If FileInFolder.Extension.Length > 0 AndAlso WindowMain.ImageType.Contains(FileInFolder.Extension.ToLower) Then
                Dim MyImageFileInPath As New WindowMain.ImageFileInPath
                MyImageFileInPath.FileFullName = FileInFolder.FullName
                MyImageFileInPath.FileName = FileInFolder.Name
                MyImageFileInPath.FileExt = FileInFolder.Extension.ToLower
                MyImageFileInPath.IsImage = True
                OpeningPath.Add(MyImageFileInPath)
            ElseIf ShowVideo = True Then
                If FileInFolder.Extension.Length > 0 AndAlso WindowMain.VideoType.Contains(FileInFolder.Extension.ToLower) Then
                    Dim MyImageFileInPath As New WindowMain.ImageFileInPath
                    MyImageFileInPath.FileFullName = FileInFolder.FullName
                    MyImageFileInPath.FileName = FileInFolder.Name
                    MyImageFileInPath.FileExt = FileInFolder.Extension.ToLower
                    MyImageFileInPath.IsImage = False
                    OpeningPath.Add(MyImageFileInPath)
                End If
            End If
        Next
        ' With one file or none no sort is needed and navigation stays off; with one file index 0
        ' is that file.
        If OpeningPath.Count > 1 Then
            OpeningPath.SortFileName(True)
            For i As Integer = 0 To OpeningPath.Count - 1
                ' Paths are compared in lower case so a differently cased name still finds its
                ' entry; the last match wins.
                If OpeningPath(i).FileFullName.ToLower = OpeningFileName.ToLower Then
                    OpeningFileIndex = i
                End If
            Next
            ButtonNext.IsEnabled = True
            ButtonPrevious.IsEnabled = True
            ButtonPlay.IsEnabled = True
        Else
            ButtonNext.IsEnabled = False
            ButtonPrevious.IsEnabled = False
            ButtonPlay.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The title panel is hidden first so an earlier image's title does not stay over a video or a
    ''' failed file; image types are checked before video types.
    ''' </summary>
    Private Function OpenFile(ByVal FileName As String, ByVal FileExt As String) As Boolean
        GridImageTitle.Visibility = Visibility.Collapsed
        If FileExt.Length > 0 Then
            If WindowMain.ImageType.Contains(FileExt) Then
                If OpenImage(FileName, FileExt) = True Then
                    Return True
                Else
                    Return False
                End If
            ElseIf WindowMain.VideoType.Contains(FileExt) = True Then
                If OpenVideo(FileName) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
    End Function

    Private Function OpenImage(ByVal FileName As String, ByVal FileExt As String) As Boolean
        OpenImage = False
        Try
            Try
                imageStreamSource.Close()
                imageStreamSource.Dispose()
            Catch ex As Exception
            End Try
            ' FileShare.Read lets other readers open the file while this stream holds it.
            imageStreamSource = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim decoder As New BitmapImage
            With decoder
                .BeginInit()
                .StreamSource = imageStreamSource
                .EndInit()
                ' A zero width means nothing usable was decoded; leaving here returns False, set
                ' above.
                If decoder.Width = 0 Then
                    Exit Function
                End If
                Dim RotateAngle As Integer = 0
                Dim myTitle As String
                Try
                    Dim frame As BitmapFrame
                    Dim metadata As BitmapMetadata
                    ' Metadata comes from a second frame opened by path; any failure, such as a
                    ' format without EXIF or a missing tag, lands in the catch and shows the image
                    ' unrotated.
                    frame = BitmapFrame.Create(New Uri(FileName, UriKind.RelativeOrAbsolute))
                    metadata = CType(frame.Metadata, BitmapMetadata)
                    ' Tag 274 is the EXIF Orientation; values other than 3, 6 and 8, including
                    ' mirrored ones, leave the image unrotated.
                    Dim angle As Short = CType(metadata.GetQuery("/app1/ifd/{ushort=274}"), Short)
                    Select Case angle
                        Case 3 ' Means rotating 180 degrees
                            RotateAngle = 180
                        Case 6 ' Means rotating 90 degrees clockwise.
                            RotateAngle = 90
                        Case 8 ' Means rotating 90 degrees counter clockwise.
                            RotateAngle = -90
                        Case Else
                    End Select

                    myTitle = metadata.Title
                    If myTitle = Nothing Then myTitle = CType(metadata.GetQuery("/app1/ifd/{ushort=40091}"), String) 'XPTitle
                Catch ex As Exception
                    RotateAngle = 0
                End Try
                ' Clearing the source before setting the transform keeps the old picture from
                ' showing with the new rotation.
                Image1.Source = Nothing
                ' A LayoutTransform, unlike a RenderTransform, makes layout use the rotated size,
                ' so Stretch fits the turned image.
                Image1.LayoutTransform = New System.Windows.Media.RotateTransform(RotateAngle)
                Image1.Source = decoder
                OpeningFileName = FileName
                ' VB compares strings with Nothing as empty, so an empty title also keeps the
                ' panel hidden.
                If myShowTitleInSlide AndAlso myTitle <> Nothing Then
                    GridImageTitle.Visibility = Visibility.Visible
                    ImageTitle.Text = myTitle
                End If
                VideoPlaying = False
                ' Clearing the video source ends any video still loaded from the previous file.
                VideoPlayer.VideoSource = Nothing
                Image1.Visibility = Visibility.Visible
                OpenImage = True
            End With
        Catch ex As Exception
            OpenImage = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as the source is set. Without auto-play VideoPlaying stays False, so
    ''' ShowNext starts TimerPlayer and the slide moves on after one interval.
    ''' </summary>
    Private Function OpenVideo(ByVal FileName As String) As Boolean
        OpenVideo = False
        VideoPlayer.VideoSource = New Uri(FileName, UriKind.RelativeOrAbsolute)
        If myAutoPlayVideo = True Then
            VideoPlaying = True
            TimerPlayer.Stop()
            VideoPlayer.PlayVideo()
        End If
        OpeningFileName = FileName
        Image1.Visibility = Visibility.Collapsed
        OpenVideo = True
    End Function

    Private Sub ButtonNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonNext.Click
        TimerPlayer.Stop()
        ShowNext(OpeningFileIndex)
    End Sub

    Private Sub ButtonPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPrevious.Click
        TimerPlayer.Stop()
        ShowPrevious(OpeningFileIndex)
    End Sub

    Private Sub ShowNext(ByVal i As Int32)
        OldOpenedIndex = i
        ShowImage(i, 1)
        ' Restarts automatic stepping only when play is checked, there are at least two files, no
        ' video is running and the timer is not already on.
        If (If(OpeningPath.Count <= 1, False, ButtonPlay.IsChecked) AndAlso VideoPlaying = False) AndAlso TimerPlayer.Enabled = False Then
            TimerPlayer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Wraps the index at both ends: with 4 files, 3 + 1 gives 0 and 0 - 1 gives 3. On failure it
    ''' recurses in the same direction; when it wraps back to OldOpenedIndex and that file fails
    ''' too, navigation and playback are switched off.
    ''' </summary>
    Private Sub ShowImage(ByVal index As Integer, ByVal AddValue As Integer)
        OpeningFileIndex = index + AddValue
        If OpeningFileIndex > (OpeningPath.Count - 1) Then OpeningFileIndex = 0
        If OpeningFileIndex < 0 Then OpeningFileIndex = OpeningPath.Count - 1
        If Not OpenFile(OpeningPath(OpeningFileIndex).FileFullName, OpeningPath(OpeningFileIndex).FileExt) Then
            If OldOpenedIndex <> OpeningFileIndex Then
                ShowImage(OpeningFileIndex, AddValue)
            Else
                ButtonNext.IsEnabled = False
                ButtonPrevious.IsEnabled = False
                ButtonPlay.IsChecked = False
                ButtonPlay.IsEnabled = False
                TimerPlayer.Stop()
                VideoPlayer.VideoSource = Nothing
            End If
        End If
    End Sub

    Private Sub ShowPrevious(ByVal i As Int32)
        OldOpenedIndex = i
        ShowImage(i, -1)
        If (If(OpeningPath.Count <= 1, False, ButtonPlay.IsChecked) AndAlso VideoPlaying = False) AndAlso TimerPlayer.Enabled = False Then
            TimerPlayer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Starts TimerPlayer before opening the file; on failure it hands over to ShowNext from the
    ''' original index.
    ''' </summary>
    Private Sub ShowNext1(ByVal i As Int32)
        OpeningFileIndex = i + 1
        If OpeningFileIndex > (OpeningPath.Count - 1) Then OpeningFileIndex = 0
        If If(OpeningPath.Count <= 1, False, ButtonPlay.IsChecked) = True Then
            TimerPlayer.Start()
        End If
        If Not OpenFile(OpeningPath(OpeningFileIndex).FileFullName, OpeningPath(OpeningFileIndex).FileExt) Then
            If i <> OpeningFileIndex Then
                ShowNext(i)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of ShowNext1 stepping backward, handing failures to ShowPrevious.
    ''' </summary>
    Private Sub ShowPrevious1(ByVal i As Int32)
        OpeningFileIndex = i - 1
        If OpeningFileIndex < 0 Then OpeningFileIndex = OpeningPath.Count - 1
        If If(OpeningPath.Count <= 1, False, ButtonPlay.IsChecked) = True Then
            TimerPlayer.Start()
        End If
        If Not OpenFile(OpeningPath(OpeningFileIndex).FileFullName, OpeningPath(OpeningFileIndex).FileExt) Then
            If i <> OpeningFileIndex Then
                ShowPrevious(i)
            End If
        End If
    End Sub

    Private Sub ButtonPlay_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPlay.Checked
        ' The first automatic step comes one full interval after checking.
        TimerPlayer.Start()
    End Sub

    Private Sub ButtonPlay_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonPlay.Unchecked
        TimerPlayer.Stop()
    End Sub

    Private Sub TimerPlayer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerPlayer.Tick
        ' While the timer is running, ShowNext sees it enabled and leaves it running at its steady
        ' interval.
        ShowNext(OpeningFileIndex)
    End Sub

    Private Sub VideoPlayer_MediaEnded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles VideoPlayer.MediaEnded
        ' Clearing VideoPlaying before ShowNext lets ShowNext restart TimerPlayer, which OpenVideo
        ' stopped when auto-play began.
        If If(OpeningPath.Count <= 1, False, ButtonPlay.IsChecked) = True Then
            VideoPlaying = False
            ShowNext(OpeningFileIndex)
        End If
    End Sub

    Private Sub FillScreen_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FillScreen.Checked
        SetFillScreen()
    End Sub

    Private Sub FillScreen_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FillScreen.Unchecked
        SetFillScreen()
    End Sub

    ''' <summary>
    ''' UniformToFill fills the window and crops the overflow; Uniform shows the whole image,
    ''' leaving bars at the sides.
    ''' </summary>
    Private Sub SetFillScreen()
        If FillScreen.IsChecked Then
            FillScreen.Content = My.Resources.UI_Text.WindowSlide_FullImage
            FillScreen.ToolTip = My.Resources.UI_Text.WindowSlide_FullImage_ToolTip
            Image1.Stretch = Stretch.UniformToFill
        Else
            FillScreen.Content = My.Resources.UI_Text.WindowSlide_FillScreen
            FillScreen.ToolTip = My.Resources.UI_Text.WindowSlide_FillScreen_ToolTip
            Image1.Stretch = Stretch.Uniform
        End If
    End Sub
End Class
End Namespace
