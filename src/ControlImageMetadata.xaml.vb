' Shows an image's file facts and its EXIF and XMP metadata as name-value rows, and for JPEG files
' lets the user edit the title, comment and rating and write them back. The host sets
' ImageFileInfo, metadata and the size, dpi and bit-depth fields, and SetSkinStyle supplies the
' brushes. LoadMetaValue then clears the edit flags, raises SettingValue and queues LoadMetaValues
' on the dispatcher. LoadMetaValues refills the ObservableCollection the list is bound to, reads
' the editable values with fallbacks from metadata properties to raw tag queries, calls LoadExif
' for the read-only rows and finally draws a luminance histogram. Edits set the UserChanged flags
' and show the save panel. Save_Click writes each changed field using up to three strategies, and
' Cancel_Click restores the values last read or saved.
Imports System.Collections.ObjectModel
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports System.IO
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace DrasaRix
''' <summary>
''' Partial class joined with its XAML, which declares the named elements used here, such as Save,
''' ImageTitle, ImageRating, MetadataList, ImageBar and PathImageBar.
''' </summary>
Public Class ControlImageMetadata

    ''' <summary>
    ''' Rows shown in MetadataList; the constructor makes this the list's DataContext, and
    ''' LoadMetaValues clears and refills it on each load.
    ''' </summary>
    Dim myImageInfos As New ImageInfos
    ''' <summary>
    ''' Path captured by LoadMetaValue. Save_Click writes to this path, and the change handlers
    ''' ignore edits while it is still Nothing, that is, before the first load.
    ''' </summary>
    Dim ImageFileFullName As String = Nothing

#Region "Default Value"

    ''' <summary>
    ''' Placeholder brush, with TextColor as the brush for real values; both come from SetSkinStyle
    ''' and stay Nothing until it runs.
    ''' </summary>
    Dim TextColorDefault As Brush
    Dim TextColor As Brush

    ''' <summary>
    ''' Text shown for every missing or unreadable value. Several checks compare results with it, so
    ''' the EXIF_TYPE formatters return exactly this string when there is no value.
    ''' </summary>
    Dim unknown As String = My.Resources.UI_Text.Unknown ' "未知"

#End Region

#Region "Read From Image Data"

    ''' <summary>从图片文件中读取的数据</summary>
    Friend metadata As BitmapMetadata

    ''' <summary>从图片文件中获取的概要信息</summary>
    Friend ImageFileInfo As FileInfo

    ''' <summary>
    ''' Set by the host before LoadMetaValue. A 0 in width or height, in either dpi or in bit depth
    ''' hides the matching row, and an ImageWidth of 0 also hides the histogram.
    ''' </summary>
    Friend ImageWidth, ImageHeight, Xdpi, Ydpi, BitsPerPixel As Integer

#End Region

#Region "For Save"
    ''' <summary>
    ''' Set by the TextChanged handlers and read by Save_Click to decide whether the title or the
    ''' comment is written; loads, Cancel and TextReset clear them.
    ''' </summary>
    Dim UserChanged_Title, UserChanged_Comment As Boolean

    ''' <summary>
    ''' True while code is putting values into the editors, so that the change handlers do not take
    ''' those values for user edits. LoadMetaValue sets it and LoadMetaValues clears it near its
    ''' end.
    ''' </summary>
    Dim SettingValue As Boolean

#End Region

#Region "Title and Comment"

    ''' <summary>
    ''' Placeholder texts shown in TextColorDefault when the image has no title or comment.
    ''' </summary>
    Dim DefaultTitle, DefaultComment As String

    ''' <summary>
    ''' Values last read from or saved to the file, with Nothing meaning none; SetTextBoxColor, and
    ''' through it Cancel, restores the editors from these.
    ''' </summary>
    Dim TitleInImage, CommentInImage As String

#End Region

    ''' <summary>
    ''' Raw manufacturer and model from the last LoadExif, not trimmed; empty when the image has
    ''' none, never the unknown text.
    ''' </summary>
    Friend CameraModel As String = ""
    Friend CameraManufacturer As String = ""

    ''' <summary>
    ''' Fills captions and tooltips from the localized resources, binds the list to the row
    ''' collection and sizes the histogram area; no file is read until LoadMetaValue.
    ''' </summary>
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Save.Content = My.Resources.UI_Text.ButtonSave
        Cancel.Content = My.Resources.UI_Text.ButtonCancel

        ImageTitle.ToolTip = My.Resources.UI_Text.ImageMeta_DefaultTitleTip
        ImageComment.ToolTip = My.Resources.UI_Text.ImageMeta_DefaultCommentTip

        TextBlock_ImageTitle.Text = My.Resources.UI_Text.ImageMeta_DefaultTitleTip
        TextBlock_ImageComment.Text = My.Resources.UI_Text.ImageMeta_DefaultCommentTip

        DefaultTitle = My.Resources.UI_Text.ImageMeta_DefaultTitle
        DefaultComment = My.Resources.UI_Text.ImageMeta_DefaultComment

        ' Bound once here; later loads only change the collection's contents.
        MetadataList.DataContext = myImageInfos

        ImageRating.ToolTip = My.Resources.UI_Text.EXIF_Rating

        PathImageBar.ToolTip = My.Resources.UI_Text.ImageMeta_ImageBarTip
        ' Taken from the constants in the Image Bar region, which are also the coordinates
        ' LoadImageBar draws in.
        ImageBar.Width = ImageBarWidth
        ImageBar.Height = ImageBarHeight

    End Sub

    ''' <summary>
    ''' 获取当前控件中的焦点是否位于可编辑的控件上
    ''' </summary>
    Friend ReadOnly Property IsEditFocused() As Boolean
        Get
            Return ImageTitle.IsFocused Or ImageComment.IsFocused Or ImageRating.IsFocused
        End Get
    End Property

    ''' <summary>
    ''' 更新皮肤素材的引用
    ''' </summary>
    Friend Sub SetSkinStyle()
        ' FindResource walks the resource tree and throws if a key is missing; the CType also
        ' requires both resources to be SolidColorBrush.
        TextColorDefault = CType(FindResource("TextColorMetaTitle"), SolidColorBrush)
        TextColor = CType(FindResource("TextColor"), SolidColorBrush)

        ' Reapplies the brushes by rewriting both editors from TitleInImage and CommentInImage,
        ' which also replaces any unsaved text and hides the save panel.
        SetTextBoxColor()
    End Sub

    ''' <summary>加载图片元数据</summary>
    Friend Sub LoadMetaValue()

        ' Edits made to the previous image are forgotten before the new one is queued.
        UserChanged_Title = False
        UserChanged_Comment = False

        ' Stays True until LoadMetaValues has filled the editors, so the TextChanged and
        ' RatingValueChanged events raised by those assignments are ignored.
        SettingValue = True

        SavePanel.Visibility = Windows.Visibility.Hidden

        ' ImageFileInfo must be set before this call; its path is kept for Save_Click and for the
        ' change handlers' not-loaded check.
        ImageFileFullName = ImageFileInfo.FullName

        ' Queues LoadMetaValues at Background priority, so this call returns before any row
        ' exists. ImageFileInfo, metadata and the size fields are read when the queued call runs,
        ' not when it is queued.
        Me.Dispatcher.BeginInvoke(DispatcherPriority.Background, New BackgroundSub(AddressOf Me.LoadMetaValues))

    End Sub

    Private Delegate Sub BackgroundSub()

    ''' <summary>
    ''' Builds the rows in a fixed order: file name, size, dimensions and pixel count; then, for
    ''' JPEGs with metadata, the editors and the EXIF rows; then dpi, bit depth, the read-only flag
    ''' and the three file times; and last the histogram. Failures in the metadata part are caught,
    ''' so the file rows after it are still added.
    ''' </summary>
    Private Sub LoadMetaValues()

#Region "Get File Information"

        ' Clearing the ObservableCollection empties the bound list at once, and rows then appear
        ' as each Add runs.
        myImageInfos.Clear()

        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_FileName, ImageFileInfo.Name))

        Dim sFileLength As String
        ' Picks the unit by size and keeps one decimal. For example, 2,500,000 bytes is over 1024
        ' KB, so 2,500,000 / 104,857.6 = 23.84, CInt gives 24 and 24 / 10 shows 2.4MB. Likewise
        ' 5,000 bytes gives 5,000 / 102.4 = 48.8, rounded to 49, shown as 4.9KB. Sizes of 1,024
        ' bytes or less are shown in bytes.
        If (ImageFileInfo.Length > 1024) Then
            If (ImageFileInfo.Length / 1024 > 1024) Then
                sFileLength = CInt(ImageFileInfo.Length / (1024 * 1024 / 10)) / 10 & "MB"
            Else
                sFileLength = CInt(ImageFileInfo.Length / (1024 / 10)) / 10 & "KB"
            End If
        Else
            sFileLength = ImageFileInfo.Length & "Byte"
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_FileSize, sFileLength))

        ' A zero width or height means the size is unknown, so neither the dimensions nor the
        ' pixel count is shown.
        If (ImageWidth = 0) Or (ImageHeight = 0) Then
        Else
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_ImageWidthHeight, ImageWidth.ToString & " x " & ImageHeight.ToString))

            ' Pixel count in millions, rounded to one decimal. For example, 1920 x 1080 =
            ' 2,073,600, divided by 100,000 gives 20.7, CInt gives 21, and times 0.1 that is 2.1.
            ' At about 50,000 pixels or fewer this rounds to 0, and no row is added.
            Dim d As Double = CInt(ImageWidth * ImageHeight / ((1000 * 1000) / 10)) * 0.1
            ' From 10 million up the count is shown in tens of millions after rounding to whole
            ' millions: 4000 x 3000 gives d = 12, and CInt(12) x 0.1 = 1.2 with the TenMillion
            ' suffix.
            If d >= 10 Then
                myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_NumberOfPixels, (CInt(d) * 0.1).ToString & My.Resources.UI_Text.TenMillion)) 'To 10 Million Pixels
            ElseIf d > 0 Then
                myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_NumberOfPixels, d.ToString & My.Resources.UI_Text.Million)) 'To 0.1 Million Pixels
            End If
        End If

#End Region

#Region "Get Image Data"

        ' The editors are offered only when metadata was read and the lower-cased extension occurs
        ' in the string ".jpg;.jpeg". Otherwise the editors are hidden and neither the editable
        ' values nor the EXIF rows are read.
        If metadata Is Nothing Or (Not ".jpg;.jpeg".Contains(ImageFileInfo.Extension.ToLower)) Then

            ImageCanNotMeta()

        Else

            Try
                ' VB treats Nothing and an empty string as equal here, so an empty Title also
                ' falls back to the XPTitle tag 40091; the comment does the same with tag 40092.
                TitleInImage = metadata.Title   '标题
                If TitleInImage = Nothing Then '标题
                    TitleInImage = metadata.GetQuery("/app1/ifd/{ushort=40091}")
                End If

                CommentInImage = metadata.Comment   '说明
                If CommentInImage = Nothing Then '说明
                    CommentInImage = metadata.GetQuery("/app1/ifd/{ushort=40092}")
                End If

                ' The rating is looked up in this order: the Rating property, tag 18249, the XMP
                ' MicrosoftPhoto:Rating value, then tag 18246. An Integer compared with Nothing is
                ' compared with 0, so a rating of 0 counts as absent. Values from the Rating
                ' property and tag 18246 go to RatingValue1_5, and those from tag 18249 and XMP go
                ' to RatingValue.
                Dim Rating As Integer = metadata.Rating '分级
                If Rating = Nothing Then '分级
                    Rating = metadata.GetQuery("/app1/ifd/{ushort=18249}") '分级 windows xp 中的用法
                    If Rating = Nothing Then
                        Try
                            ' A missing XMP value converts to 0 without throwing, so the tag 18246
                            ' fallback is reached only when the query or the conversion throws.
                            Rating = metadata.GetQuery("/xmp/MicrosoftPhoto:Rating") 'Windows Vista 中的分级设置获得评级方式
                            ImageRating.RatingValue = Rating
                        Catch ex As Exception
                            'Windows XP 中的评级信息，xp中的评级为5分制
                            Try
                                Rating = metadata.GetQuery("/app1/ifd/{ushort=18246}")
                                ImageRating.RatingValue1_5 = Rating
                            Catch ex2 As Exception
                                ImageRating.RatingValue = Nothing
                            End Try
                        End Try
                    Else
                        ImageRating.RatingValue = Rating
                    End If
                Else
                    ImageRating.RatingValue1_5 = Rating
                End If

                ' Puts the values just read into the editors, or the placeholders when they are
                ' empty; SettingValue is still True, so the TextChanged events this raises are
                ' ignored.
                TextReset()

                ImageTitle.Visibility = Windows.Visibility.Visible
                ' Each editor's read-only state follows the file's read-only attribute.
                ImageTitle.IsReadOnly = ImageFileInfo.IsReadOnly

                ImageComment.Visibility = Windows.Visibility.Visible
                ImageComment.IsReadOnly = ImageFileInfo.IsReadOnly

                ImageRating.Visibility = Windows.Visibility.Visible
                ImageRating.IsReadOnly = ImageFileInfo.IsReadOnly

                ' EXIF rows are read in their own Try, so a failure there does not reach the outer
                ' Catch, which would hide the editors just made visible.
                Try
                    LoadExif(metadata)
                Catch ex As Exception
                End Try

            Catch ex As Exception

                ' Any failure while reading the title, comment or rating hides the editors and
                ' clears the stored values; rows already added stay.
                ImageCanNotMeta()
            End Try
        End If

        ' The rows from here on are added whether or not the metadata part succeeded.
        If (Xdpi = 0) Or (Ydpi = 0) Then
        Else
            myImageInfos.Add(New ImageInfo("dpi", Xdpi.ToString & "," & Ydpi.ToString))
        End If

        ' Comparing an Integer with Nothing tests for 0, so an unknown bit depth adds no row.
        If (BitsPerPixel = Nothing) Then
        Else
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_BitsPerPixel, BitsPerPixel))
        End If

        If ImageFileInfo.IsReadOnly Then
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_Readonly, My.Resources.UI_Text.Yes))
        Else
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_Readonly, My.Resources.UI_Text.No))
        End If

        ' ImageInfo takes strings, so these DateTime values, like BitsPerPixel above, are turned
        ' into text by VB's implicit conversion, which follows the current culture.
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_CreationTime, ImageFileInfo.CreationTime))
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_LastWriteTime, ImageFileInfo.LastWriteTime))
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.FileInfo_LastAccessTime, ImageFileInfo.LastAccessTime))

#End Region

        ' Cleared only after every editor value is set, so from here on text and rating changes
        ' count as user edits.
        SettingValue = False

        ' A width of 0 means there is no image to sample, so the histogram is hidden instead of
        ' redrawn.
        If ImageWidth = Nothing Then
            ImageBar.Visibility = Windows.Visibility.Hidden
        Else
            LoadImageBar()
        End If

    End Sub

    ''' <summary>
    ''' Hides the save panel and locks all three editors; a later LoadMetaValues that reaches the
    ''' JPEG branch sets IsReadOnly again from the file attribute.
    ''' </summary>
    Friend Sub SetReadOnly()
        SavePanel.Visibility = Windows.Visibility.Hidden
        ImageTitle.IsReadOnly = True
        ImageComment.IsReadOnly = True
        ImageRating.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Clearing the stored values makes the next SetTextBoxColor show placeholders instead of the
    ''' previous image's text.
    ''' </summary>
    Private Sub ImageCanNotMeta()
        TitleInImage = Nothing
        CommentInImage = Nothing

        ImageTitle.Visibility = Windows.Visibility.Hidden
        ImageComment.Visibility = Windows.Visibility.Hidden
        ImageRating.Visibility = Windows.Visibility.Hidden
    End Sub

#Region "LoadExif"

    ''' <summary>
    ''' Adds one row per metadata item, mostly inside Try blocks. Each item is read through a
    ''' BitmapMetadata property where one exists, then through a raw GetQuery path, and is shown as
    ''' unknown when both are empty. Items sharing a Try stop at the first exception, which drops
    ''' the later rows of that block; a step outside any Try ends the whole method, and the caller
    ''' ignores the exception.
    ''' </summary>
    Private Sub LoadExif(ByVal metadata As BitmapMetadata)
        Dim exif_Data As String

        Try
            '/app1/ifd/{ushort=306}	DateTime	2009:10:09 13:56:19
            '/app1/ifd/exif/subifd:{uint=36867}	DateTimeOriginal	2005:12:25 17:29:33
            '/app1/ifd/exif/subifd:{uint=36868}	DateTimeDigitized	2009:10:09 13:55:31
            exif_Data = metadata.DateTaken
            If exif_Data = Nothing Then
                exif_Data = metadata.GetQuery("/app1/ifd/exif/subifd:{uint=36867}") '摄于
                If exif_Data <> Nothing Then
                    Try
                        ' DateTaken was empty, so the DateTimeOriginal text is cut by fixed
                        ' positions. For example, "2005:12:25 17:29:33" yields year from
                        ' characters 0-3, month 5-6, day 8-9, hour 11-12, minute 14-15 and second
                        ' 17-18, and is shown in the current culture's format. If parsing fails,
                        ' the raw string is kept.
                        Dim t As DateTime = New DateTime(Integer.Parse(exif_Data.Substring(0, 4)), _
                                                         Integer.Parse(exif_Data.Substring(5, 2)), _
                                                         Integer.Parse(exif_Data.Substring(8, 2)), _
                                                         Integer.Parse(exif_Data.Substring(11, 2)), _
                                                         Integer.Parse(exif_Data.Substring(14, 2)), _
                                                         Integer.Parse(exif_Data.Substring(17, 2)))
                        exif_Data = t.ToString
                    Catch ex As Exception

                    End Try
                End If
            End If

            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_DateImageTaken, exif_Data))

            '生产商
            exif_Data = metadata.CameraManufacturer '生产商
            ' The property is tried first, then the raw tag 271; the model below follows the same
            ' steps with tag 272.
            If exif_Data = Nothing Then
                exif_Data = metadata.GetQuery("/app1/ifd/exif:{uint=271}") '生产商
            End If
            If exif_Data = Nothing Then
                exif_Data = unknown
                CameraManufacturer = ""
            Else
                CameraManufacturer = exif_Data
            End If
            ' Only the displayed text is trimmed; exif_Data cannot be empty here, because an empty
            ' value was already replaced by the unknown text.
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_CameraManufacturer, exif_Data.Trim))

            '相机型号
            exif_Data = metadata.CameraModel '相机型号
            If exif_Data = Nothing Then
                exif_Data = metadata.GetQuery("/app1/ifd/exif:{uint=272}") '相机型号
            End If
            If exif_Data = Nothing Then
                exif_Data = unknown
                CameraModel = ""
            Else
                CameraModel = exif_Data
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_CameraModel, exif_Data.Trim))

        Catch ex As Exception

        End Try


#Region "曝光程序"
        ' This read is outside any Try: if GetQuery throws, LoadExif ends here and no later rows
        ' are added. exif_Data is a String, so the value arrives as its decimal text, and Select
        ' Case compares that text.
        exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=34850}") '曝光程序
        If exif_Data = Nothing Then
            exif_Data = unknown
        Else
            Select Case exif_Data
                Case "0"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_Default    '0:未定义
                Case "1"
                    exif_Data = My.Resources.UI_Text.EXIF_Manual    '1:手动
                Case "2"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_2_NormalProgram    '2:标准程序
                Case "3"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_3_AperturePriority '"光圈先决" '3:光圈先决
                Case "4"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_4_ShutterPriority '"快门先决"  '4:快门先决
                Case "5"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_CreativeProgram '"创意程序"  '5:创意程序
                Case "6"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_ActionProgram '"动态程序"  '6:动态程序
                Case "7"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_PortraitMode '"人像模式"  '7:人像模式
                Case "8"
                    exif_Data = My.Resources.UI_Text.EXIF_ProgramMode_LandscapeMode ' "风景模式" '8:风景模式
                Case Else
                    exif_Data = My.Resources.UI_Text.EXIF_Unknown '"未知"
            End Select
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ProgramMode, exif_Data))
#End Region

        Try

            '信息种类	名称
            '/app1/ifd/exif/{ushort=33434}	ExposureTime	1/15
            '/app1/ifd/exif/{ushort=33437}	FNumber	8/5
            '/app1/ifd/exif/{ushort=37386}	FocalLength	4/1
            '/app1/ifd/exif/{ushort=37380}	ExposureBiasValue	0/6
            'Exif - ISO 速度		/app1/ifd/exif/{ushort=34855}	PhotographicSensitivity	200
            '/app1/ifd/exif/{ushort=37377}	ShutterSpeedValue	0/1
            '/app1/ifd/exif/{ushort=37378}	ApertureValue	0/1
            '/app1/ifd/exif/{ushort=37379}	BrightnessValue	0/1
            '/app1/ifd/exif/{ushort=37381}	MaxApertureValue	0/1
            '/app1/ifd/exif/{ushort=37384}	LightSource	0
            '/app1/ifd/exif/{ushort=37385}	Flash	0
            '/app1/ifd/exif/{ushort=37383}	MeteringMode	0
            '/app1/ifd/exif/{ushort=37388}	SubjectDistance
            '/app1/ifd/exif/{ushort=41987}	WhiteBalance	0
            '/app1/ifd/exif/{ushort=41988}	DigitalZoomRatio	0/1
            '/app1/ifd/exif/{ushort=41989}	FocalLengthIn35mmFilm	0
            '/app1/ifd/exif/{ushort=40961}	ColorSpace	1
            '/app1/ifd/exif/{ushort=42016}	ImageUniqueID
            '/app1/ifd/exif/{ushort=41992}	Contrast	0
            '/app1/ifd/exif/{ushort=41993}	Saturation	0
            '/app1/ifd/exif/{ushort=33432}	Copyright


            '曝光时间
            exif_Data = EXIF_TYPE_5_String(metadata.GetQuery("/app1/ifd/exif/{ushort=33434}")) '曝光时间 ExposureTime	1/15
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ExposureTime, exif_Data))

            '光圈	
            exif_Data = EXIF_TYPE_5_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=33437}")) 'FNumber	8/5
            ' The formatters return exactly the unknown text for a missing tag, so the prefix is
            ' added only to real values; 8/5 gives 1.6, shown as F1.6.
            If exif_Data <> unknown Then
                exif_Data = "F" & exif_Data
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_FNumber, exif_Data))
        Catch ex As Exception
        End Try

        Try
            '焦距
            exif_Data = EXIF_TYPE_5_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=37386}")) 'FocalLength	4/1
            If exif_Data <> unknown Then
                ' Cut to at most 5 characters before the unit, so 55/3 = 18.333... shows as
                ' 18.33mm.
                exif_Data = Left(exif_Data, 5) & "mm"
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_FocalLength, exif_Data))

            '曝光补偿
            exif_Data = EXIF_TYPE_10_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=37380}")) 'ExposureBiasValue	0/6
            If exif_Data <> unknown Then
                ' Only an exact 0 gets the ± sign, so 0/6 shows ±0EV, while -2/3 gives -0.6666...
                ' and is cut to -0.66EV.
                If exif_Data = "0" Then
                    exif_Data = "±" & Left(exif_Data, 5) & "EV"
                Else
                    exif_Data = Left(exif_Data, 5) & "EV"
                End If
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ExposureBias, exif_Data))

            '光照特性
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=37384}") 'LightSource	0
            If exif_Data = Nothing Then
                exif_Data = unknown
            Else
                ' Codes 12 to 15 and 20 to 23 show the fixed labels in their Case lines instead of
                ' resource texts; codes without a Case, such as 16, show the resource's unknown
                ' text.
                Select Case exif_Data
                    Case "1"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_Daylight       '1:日光
                    Case "2"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_Fluorescent    '2:荧光
                    Case "3"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_Tungsten       '3:钨丝灯
                    Case "4"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_Flash       '4:闪光
                    Case "9"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_FineWeather       '9:晴天
                    Case "10"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_CloudyWeather       '10:多云
                    Case "11"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_Shade       '11:阴影
                    Case "12"
                        exif_Data = "7100K"        '12:日光灯日光色
                    Case "13"
                        exif_Data = "5400K"        '13:日光灯昼白色
                    Case "14"
                        exif_Data = "4500K"        '14:日光灯白色
                    Case "15"
                        exif_Data = "3700K"        '15:冷白色
                    Case "17"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_StandardLight & "A"       '17:标准光源A
                    Case "18"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_StandardLight & "B"       '18:标准光源B
                    Case "19"
                        exif_Data = My.Resources.UI_Text.EXIF_LightSource_StandardLight & "C"       '19:标准光源C
                    Case "20"
                        exif_Data = "D55"        '20:D55
                    Case "21"
                        exif_Data = "D65"        '21:D65
                    Case "22"
                        exif_Data = "D75"        '22:D75
                    Case "23"
                        exif_Data = "D50"        '23:D50
                    Case "255"
                        exif_Data = My.Resources.UI_Text.EXIF_Other '"其他"             '255:其他
                    Case Else
                        exif_Data = My.Resources.UI_Text.EXIF_Unknown '"未知"
                End Select
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_LightSource, exif_Data))
        Catch ex As Exception
        End Try

        Try
            '闪光灯模式
            Dim FlashTag As Object = metadata.GetQuery("/app1/ifd/exif/{ushort=37385}") '闪光指示
            ' A missing tag converts to 0 here, which is why the test below checks FlashTag and
            ' not iFlash.
            Dim iFlash As Short = FlashTag
            ' Only a missing tag is shown as unknown; 0 means the flash did not fire.
            If FlashTag Is Nothing Then
                exif_Data = unknown
            Else
                exif_Data = ""
                ' Bit 0 says whether the flash fired, bits 3-4 hold the mode, bits 1-2 the
                ' return-light state and bit 6 red-eye. For example, 95 (binary 1011111) is odd,
                ' so it fired; (95>>3) Mod 4 = 3 gives auto, (95>>1) Mod 4 = 3 adds TTL, and
                ' (95>>6) Mod 2 = 1 adds red-eye.
                Select Case iFlash Mod 2 '0b0000000001
                    Case 1 '本次数字为奇数的时候，说明闪光灯已点火

                        '闪光灯模式 0b0000011000
                        Select Case (iFlash >> 3) Mod 4
                            Case 1
                                exif_Data = My.Resources.UI_Text.EXIF_FlashMode_CompulsoryFiring '强制闪光
                            Case 3
                                exif_Data = My.Resources.UI_Text.EXIF_Auto '"自动"
                        End Select

                        ' The mode text, possibly empty, comes first and the fired text is
                        ' appended; the extras follow, each after a comma. For example, 25 (binary
                        ' 11001) gives auto plus fired, with no extras, because (25>>1) Mod 4 = 0
                        ' and bit 6 is clear.
                        exif_Data = exif_Data & My.Resources.UI_Text.EXIF_FlashMode_FlashFired '"闪光"

                        '是否使用外部闪光
                        Select Case (iFlash >> 1) Mod 4 '0b0000000110
                            Case 2 'NoTTL
                                exif_Data = exif_Data & "," & My.Resources.UI_Text.EXIF_FlashMode_NoTTL
                            Case 3 'TTL
                                exif_Data = exif_Data & "," & My.Resources.UI_Text.EXIF_FlashMode_TTL
                        End Select

                        '是否为红眼模式
                        Select Case (iFlash >> 6) Mod 2  '0b1000000
                            Case 1
                                exif_Data = exif_Data & "," & My.Resources.UI_Text.EXIF_FlashMode_RedEye
                        End Select
                    Case Else '闪光灯未点火
                        ' When the flash did not fire, mode 3 is auto and 2 is suppression. For
                        ' example, 16 (binary 10000) gives (16>>3) Mod 4 = 2, so suppression
                        ' followed by the did-not-fire text; modes 0 and 1 leave only the
                        ' did-not-fire text.
                        Select Case (iFlash >> 3) Mod 4 '0b0000011000
                            Case 3
                                exif_Data = My.Resources.UI_Text.EXIF_Auto  '"自动"
                            Case 2
                                exif_Data = My.Resources.UI_Text.EXIF_FlashMode_CompulsorySuppression '强制抑制闪光
                        End Select
                        exif_Data = exif_Data & My.Resources.UI_Text.EXIF_FlashMode_FlashDidNotFire '"不闪光"

                End Select
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_FlashMode, exif_Data))
        Catch ex As Exception
        End Try

        Try
            '测光方式
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=37383}") 'MeteringMode	0
            ' Code 0 and a missing tag show the unknown field, and other codes without a Case show
            ' the resource's unknown text; the Catch also gives unknown, so this row is always
            ' added.
            If exif_Data = Nothing Then
                exif_Data = unknown
            Else
                Select Case exif_Data
                    Case "0"
                        exif_Data = unknown
                    Case "1"
                        exif_Data = My.Resources.UI_Text.EXIF_MeteringMode_Average '"平均"            '1:平均
                    Case "2"
                        exif_Data = My.Resources.UI_Text.EXIF_MeteringMode_CenterWeightedAverage '"中央重点测光"        '2:中央重点测光
                    Case "3"
                        exif_Data = My.Resources.UI_Text.EXIF_MeteringMode_Spot '"点测"            '3:点测
                    Case "4"
                        exif_Data = My.Resources.UI_Text.EXIF_MeteringMode_MultiSpot '"多点测光"        '4:多点测光
                    Case "5"
                        exif_Data = My.Resources.UI_Text.EXIF_MeteringMode_Pattern '"分区测光"            '5:分区测光
                    Case "6"
                        exif_Data = My.Resources.UI_Text.EXIF_MeteringMode_Partial '"部分测光"            '6:部分测光
                    Case "255"
                        exif_Data = My.Resources.UI_Text.EXIF_Other '"其他"     '255:其他
                    Case Else
                        exif_Data = My.Resources.UI_Text.EXIF_Unknown ' "未知"
                End Select
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_MeteringMode, exif_Data))

        'ISO 速度
        exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=34855}") 'PhotographicSensitivity
        ' Also outside any Try. A present value gets an ISO- prefix, so 200 becomes ISO-200.
        If exif_Data = Nothing Then
            exif_Data = unknown
        Else
            exif_Data = "ISO-" & exif_Data
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_IsoSpeed, exif_Data))

        Try
            ' The ApplicationName property first, then the raw tag 305.
            exif_Data = metadata.ApplicationName
            If exif_Data = Nothing Then
                exif_Data = metadata.GetQuery("/app1/ifd/{ushort=305}")
            End If
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ApplicationName, exif_Data.Trim))

            exif_Data = metadata.GetQuery("/app1/ifd/{ushort=306}") '编辑时间
            If exif_Data = Nothing Then
                exif_Data = unknown
            Else
                ' Tag 306 holds colon-separated date text; EXIF_TYPE_2_DateTime returns Nothing
                ' when the text cannot be parsed, and that is then shown as unknown.
                exif_Data = EXIF_TYPE_2_DateTime(exif_Data)
                If exif_Data = Nothing Then
                    exif_Data = unknown
                End If
            End If

            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_EditTime, exif_Data))
        Catch ex As Exception
        End Try

        Try
            '作者
            exif_Data = EXIF_GetStringsFromCollection(metadata.Author)  '作者
            Try
                If exif_Data = Nothing Then
                    exif_Data = System.Text.Encoding.Unicode.GetString(metadata.GetQuery("/app1/ifd/{ushort=40093}")).Trim(Chr(0)).Trim   '作者	日本語
                End If
                If exif_Data = Nothing Then
                    exif_Data = metadata.GetQuery("/app1/ifd/{ushort=315}") '作者 不支持日文
                End If
            Catch ex As Exception

            End Try
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Author, exif_Data))

            '版权
            exif_Data = metadata.Copyright
            If exif_Data = Nothing Then
                exif_Data = metadata.GetQuery("/app1/ifd/{ushort=33432}") '版权
            End If
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Copyright, exif_Data))

            '主体
            exif_Data = metadata.Subject '主题 Subject	中国語
            If exif_Data = Nothing Then
                ' The Subject property first, then the raw tag 40095.
                exif_Data = metadata.GetQuery("/app1/ifd/{ushort=40095}") '主题 Subject	英文
            End If
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Subject, exif_Data))

            '标记 Keywords
            exif_Data = EXIF_GetStringsFromCollection(metadata.Keywords) '标记
            Try
                If exif_Data = Nothing Then
                    ' Keywords are joined with spaces; if there are none, tag 40094 is decoded
                    ' from UTF-16 bytes the same way as the author.
                    exif_Data = System.Text.Encoding.Unicode.GetString(metadata.GetQuery("/app1/ifd/{ushort=40094}")).Trim(Chr(0)).Trim   '标记	日本語
                End If
            Catch ex As Exception

            End Try
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Keywords, exif_Data))

        Catch ex3 As Exception
        End Try

        Try
            '对比度
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=41992}") 'Contrast	0
            If exif_Data = Nothing Then
                exif_Data = unknown
            Else
                ' Contrast, saturation and white balance follow the metering pattern: a missing
                ' tag or an exception shows unknown, and the row is added in every case.
                Select Case exif_Data
                    Case "0"
                        exif_Data = My.Resources.UI_Text.EXIF_normal     '0:普通
                    Case "1"
                        exif_Data = My.Resources.UI_Text.EXIF_Contrast_Soft       '1: 柔和
                    Case "2"
                        exif_Data = My.Resources.UI_Text.EXIF_Contrast_Hard '"强烈"     '2: 强烈
                    Case Else
                        exif_Data = My.Resources.UI_Text.EXIF_Unknown '"未知"
                End Select
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Contrast, exif_Data))

        Try
            '饱和度
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=41993}") 'Saturation	0
            If exif_Data = Nothing Then
                exif_Data = unknown
            Else
                Select Case exif_Data
                    Case "0"
                        exif_Data = My.Resources.UI_Text.EXIF_normal '"普通"     '0:普通
                    Case "1"
                        exif_Data = My.Resources.UI_Text.EXIF_Saturation_Low ' "低"       '1: 低
                    Case "2"
                        exif_Data = My.Resources.UI_Text.EXIF_Saturation_High '"高"     '2: 高
                    Case Else
                        exif_Data = My.Resources.UI_Text.EXIF_Unknown ' "未知"
                End Select
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Saturation, exif_Data))

        Try
            '白平衡
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=41987}") 'WhiteBalance	0
            If exif_Data = Nothing Then
                exif_Data = unknown
            Else
                Select Case exif_Data
                    Case "0"
                        exif_Data = My.Resources.UI_Text.EXIF_Auto '"自动" '0:自动
                    Case "1"
                        exif_Data = My.Resources.UI_Text.EXIF_Manual '"手动"
                    Case Else
                        exif_Data = My.Resources.UI_Text.EXIF_Unknown
                End Select
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_WhiteBalance, exif_Data))

        '光圈
        Try
            exif_Data = EXIF_TYPE_5_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=37378}")) '光圈 ApertureValue	0/1
            ' An APEX value: the f-number is 2^(AV/2). Example: 3 gives F2.828.
            If exif_Data <> unknown Then exif_Data = Math.Pow(2, exif_Data / 2)
        Catch ex As Exception
            exif_Data = Nothing
        End Try
        ' The Catch sets Nothing, which this turns into unknown, so the aperture row is always
        ' added.
        If exif_Data = Nothing Then
            exif_Data = unknown
        End If
        If exif_Data <> unknown Then
            exif_Data = "F" & Left(exif_Data, 5)
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Aperture, exif_Data))

        Try
            ' Shown as the text of whatever GetQuery returns, without the fraction decoding used
            ' for the other rational tags.
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=37379}") '亮度 BrightnessValue	0/1
        Catch ex As Exception
            exif_Data = Nothing
        End Try
        If exif_Data = Nothing Then
            exif_Data = unknown
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_Brightness, exif_Data))

        '镜头变焦放大倍率
        exif_Data = EXIF_TYPE_5_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=41988}")) 'DigitalZoomRatio	0/1
        ' A stored 0/1 is nonzero when packed, so it reads as "0" and not as unknown.
        If exif_Data <> unknown Then
            exif_Data = Left(exif_Data, 5)
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_DigitalZoomRatio, exif_Data))

        '换算成35mm法相机焦距
        exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=41989}") 'FocalLengthIn35mmFilm	0, a plain SHORT
        ' A plain number, so it is used as text directly; 0 is treated like a missing tag.
        If exif_Data = Nothing OrElse exif_Data = "0" Then
            exif_Data = unknown
        Else
            exif_Data = exif_Data & "mm"
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_FocalLengthIn35mmFilm, exif_Data))

        '色彩空间
        exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=40961}") 'ColorSpace	  1
        If exif_Data = Nothing Then
            exif_Data = unknown
        Else
            'ColorSpace	FFFF，1：
            Select Case exif_Data
                ' Only 1 and 65535 are named; 65535, the uncalibrated value, is shown with the
                ' AdobeRGB label.
                Case "1"
                    exif_Data = "sRGB"      'sRGB	1
                Case "65535"
                    exif_Data = "AdobeRGB"  'Uncalibrated	FFFF
                Case Else
                    exif_Data = My.Resources.UI_Text.EXIF_Unknown '"未知"
            End Select
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ColorSpace, exif_Data))

        Try
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=42016}") 'ImageUniqueID
        Catch ex As Exception
            exif_Data = Nothing
        End Try
        If exif_Data = Nothing Then
            exif_Data = unknown
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ImageID, exif_Data))

        '相机序列号
        Try
            ' The XMP value may be absent or its query may fail; both give unknown.
            exif_Data = metadata.GetQuery("/xmp/MicrosoftPhoto:CameraSerialNumber") ';=Camera serial number
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_CameraSerialNumber, exif_Data))

        ' The four XMP lens and flash rows share one Try, so an exception skips the rest of them.
        Try
            '镜头制造商
            exif_Data = metadata.GetQuery("/xmp/MicrosoftPhoto:LensManufacturer") ';=Lens manufacturer
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_LensManufacturer, exif_Data))

            '镜头型号
            exif_Data = metadata.GetQuery("/xmp/MicrosoftPhoto:LensModel") ';=Lens model
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_LensModel, exif_Data))

            '闪光灯制造商
            exif_Data = metadata.GetQuery("/xmp/MicrosoftPhoto:FlashManufacturer") ';=Flash manufacturer
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_FlashManufacturer, exif_Data))

            '闪光灯型号
            exif_Data = metadata.GetQuery("/xmp/MicrosoftPhoto:FlashModel") ';=Flash model
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
            myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_FlashModel, exif_Data))
        Catch ex As Exception
        End Try

        'EXIF 版本
        Try
            ' Shown as whatever text the returned value converts to; an empty value or an
            ' exception gives unknown, as for the maker note below.
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=36864}") 'ExifVersion	0230

            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_EXIFVersion, exif_Data))

        Try

            '制造商备注
            exif_Data = metadata.GetQuery("/app1/ifd/exif/{ushort=37500}") 'MakerNote
            If exif_Data = Nothing Then
                exif_Data = unknown
            End If
        Catch ex As Exception
            exif_Data = unknown
        End Try
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_MakerNote, exif_Data))

        '/app1/ifd/exif/{ushort=37398}	TIFFEPStandardID	6
        '/app1/ifd/exif/{ushort=37399}	SensingMethod	2
        '/app1/ifd/exif/subifd:{uint=36864}	ExifVersion	0230
        '/app1/ifd/exif/subifd:{uint=36868}	DateTimeDigitized	2009:10:09 13:55:31
        '/app1/ifd/exif/subifd:{uint=36867}	DateTimeOriginal	2005:12:25 17:29:33
        '/app1/ifd/exif/subifd:{uint=37121}	ComponentsConfiguration	1,2,3,0

        '光圈值
        exif_Data = EXIF_TYPE_5_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=37381}")) 'MaxApertureValue	0/1
        ' Not inside a Try. A stored 0/1 gives "0", then 2^0 = 1, shown as F1.
        If exif_Data <> unknown Then
            ' An APEX value, like ApertureValue above.
            exif_Data = "F" & Left(Math.Pow(2, exif_Data / 2), 5)
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_MaxAperture, exif_Data))

        '快门速度
        exif_Data = EXIF_TYPE_10_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=37377}")) 'ShutterSpeedValue	0/1
        ' ShutterSpeedValue is signed, so EXIF_TYPE_10_Decimal is used. The APEX number is shown
        ' as it is, cut to five characters, and is not converted to seconds.
        If exif_Data <> unknown Then
            exif_Data = Left(exif_Data, 5)
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_ShutterSpeedValue, exif_Data))

        '镜头的最近对焦距离
        exif_Data = EXIF_TYPE_5_Decimal(metadata.GetQuery("/app1/ifd/exif/{ushort=37382}")) 'SubjectDistance
        ' Tag 37382 is read here and shown, cut to five characters, with an M suffix.
        If exif_Data <> unknown Then
            exif_Data = Left(exif_Data, 5) & "M"
        End If
        myImageInfos.Add(New ImageInfo(My.Resources.UI_Text.EXIF_SubjectDistance, exif_Data))

        'MeteringMode
        'Value	Meaning
        '0	Unknown
        '1	Average
        '2	Center-weighted average
        '3	Spot
        '4	Multi-spot
        '5	Multi-segment (pattern)
        '6	Partial
        '255	Other

        'Contrast	EXIF 4.4 (April 2002): 0-3
        '0=Normal, 1=Soft, 2=Hard
        'GDI+ since about 2.0 supports 3=VeryHard

    End Sub

    ''' <summary>
    ''' Joins the entries with single spaces; Nothing or an empty collection returns Nothing, so
    ''' callers can fall back. For example, {"sea", "sun"} gives "sea sun".
    ''' </summary>
    Private Function EXIF_GetStringsFromCollection(ByVal Value As ReadOnlyCollection(Of String)) As String
        If Value Is Nothing Then
            Return Nothing
        End If
        If Value.Count > 0 Then
            Dim ValueStr As String = ""
            For Each s As String In Value
                ' Every entry gets a leading space, and the Trim below removes the one before the
                ' first entry.
                ValueStr = ValueStr & " " & s
            Next
            Return ValueStr.Trim
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses the fixed yyyy:MM:dd HH:mm:ss layout by character position and returns the DateTime
    ''' in the current culture's text; a shorter or non-numeric string, or an impossible date,
    ''' returns Nothing.
    ''' </summary>
    Private Function EXIF_TYPE_2_DateTime(ByVal value As String) As String
        ' ASCII型 時刻表示 将 2005:12:25 17:29:33 - > 2005-12-25 17:29:33
        Try
            Dim t As DateTime = New DateTime(Integer.Parse(value.Substring(0, 4)), _
                                         Integer.Parse(value.Substring(5, 2)), _
                                         Integer.Parse(value.Substring(8, 2)), _
                                         Integer.Parse(value.Substring(11, 2)), _
                                         Integer.Parse(value.Substring(14, 2)), _
                                         Integer.Parse(value.Substring(17, 2)))
            Return t.ToString
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Decodes an unsigned rational packed with the numerator in the low 32 bits and the
    ''' denominator in the high 32 bits, as the masks show. A missing tag arrives as Nothing, which
    ''' converts to 0 and gives unknown. Results below 1 are shown as 1/x: 1/15 gives 0.0667, whose
    ''' inverse 15 shows as "1/15", while 8/5 gives 1.6.
    ''' </summary>
    Private Function EXIF_TYPE_5_String(ByVal value As ULong) As String
        'unsigned int 2[列]型 分數表示
        If value = 0 Then
            Return unknown
        End If
        ' The quotient is a Double. A zero denominator yields infinity, which CDec cannot hold, so
        ' it throws, and the caller's Try catches it.
        Dim d As Decimal = CDec((CLng(value) And &HFFFFFFFFL) / ((CLng(value) And &HFFFFFFFF00000000L) >> 32))
        ' Convert.ToInt32 rounds the inverse: 10/1250 = 0.008 inverts to 125, shown as 1/125.
        If d < 1 Then
            d = 1 / d
            Return "1/" & Convert.ToInt32(d)
        Else
            Return d
        End If
    End Function

    ''' <summary>
    ''' Same unpacking as EXIF_TYPE_5_String, but returns the plain quotient as Double text: 4/1
    ''' gives "4" and 8/5 gives "1.6".
    ''' </summary>
    Private Function EXIF_TYPE_5_Decimal(ByVal value As ULong) As String

        'unsigned int 2[列]型 分數表示
        If value = 0 Then
            Return unknown
        End If
        Return ((CLng(value) And &HFFFFFFFFL) / ((CLng(value) And &HFFFFFFFF00000000L) >> 32)).ToString
    End Function

    ''' <summary>
    ''' Signed fraction packed like EXIF_TYPE_5. Each half is read as a signed 32-bit number.
    ''' Example: 0/6 gives "0", and -2/3 gives "-0.666...".
    ''' </summary>
    Private Function EXIF_TYPE_10_Decimal(ByVal value As Long) As String '10分数表示 曝光补偿
        'int 2[列]型 分數表示
        Try
            ' 0 stands for a missing tag, as in the unsigned versions; a real 0/d value is nonzero
            ' once packed, because its denominator is set.
            If value = 0 Then
                Return unknown
            End If
            ' Shifting left and then right by 32 sign-extends the low half, and the arithmetic
            ' right shift keeps the sign of the high half.
            Return (((value << 32) >> 32) / (value >> 32)).ToString
        Catch ex As Exception
            Return unknown
        End Try
    End Function

#End Region

#Region "Save Event"

    ''' <summary>
    ''' Raised at the start of Save_Click with the button's sender and arguments, before the file is
    ''' checked and before anything is written.
    ''' </summary>
    Friend Event Metadata_Saving As RoutedEventHandler

    Private Sub Save_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Save.Click

        RaiseEvent Metadata_Saving(sender, e)

        ' Uses the path captured at load. If the file has since gone, nothing is written, but the
        ' save panel is still hidden below and the edits stay in the editors.
        Dim fInfo As New System.IO.FileInfo(ImageFileFullName)
        If fInfo.Exists Then

            ' The wait cursor is reset only at the end of this block.
            Me.Cursor = Cursors.Wait

            ' Title, comment and rating are written one after another, each opening the file
            ' again. A failure in one shows a message, and the others are still tried.
            If UserChanged_Title Then
                Dim fs As System.IO.FileStream = Nothing
                Dim CurrentImage As System.Drawing.Image = Nothing
                Try
#Region "Jpeg of Windows"
                    ' First strategy: write through the WPF in-place metadata writer. TrySave
                    ' returns False, without throwing, when the metadata cannot be written in
                    ' place, which leads to the next strategies.
                    fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Dim decoder As New JpegBitmapDecoder(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                    Dim newimage As BitmapFrame = decoder.Frames(0)

                    Dim MetadataWriter As InPlaceBitmapMetadataWriter = newimage.CreateInPlaceBitmapMetadataWriter()

                    Dim successful As Boolean

                    MetadataWriter.Title = ImageTitle.Text
                    successful = MetadataWriter.TrySave()
                    ' Each stream is closed before the next attempt opens the file again; Finally
                    ' disposes it once more, which FileStream allows.
                    fs.Close()
                    fs.Dispose()

                    If Not successful Then
                        fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                        decoder = New JpegBitmapDecoder(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                        newimage = decoder.Frames(0) 'TrySave
                        MetadataWriter = newimage.CreateInPlaceBitmapMetadataWriter()

                        ' Second strategy, on a fresh decoder: tag 40091 receives the text as
                        ' UTF-16 bytes with a closing NUL, so "Sea" becomes 8 bytes.
                        MetadataWriter.SetQuery("/app1/ifd/{ushort=40091}", System.Text.Encoding.Unicode.GetBytes(ImageTitle.Text & Chr(0)))

                        successful = MetadataWriter.TrySave()
                        fs.Close()
                        fs.Dispose()
                    End If

#End Region

                    ' Third strategy, using System.Drawing: load the file, set property items,
                    ' save a newly encoded JPEG to a temporary file and copy it over the original.
                    If Not successful Then

#Region "Jpeg of Framework"
                        ' PropertyItem has no public constructor, so an item is taken from this
                        ' resource image's PropertyItems(0), which must exist, and every field
                        ' used is then overwritten.
                        CurrentImage = My.Resources.i
                        Dim ImageProp As System.Drawing.Imaging.PropertyItem = CurrentImage.PropertyItems(0)

                        CurrentImage.Dispose()
                        ' Read access is enough here, because the file is replaced later by
                        ' File.Copy and not through this stream.
                        fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

                        CurrentImage = System.Drawing.Image.FromStream(fs)

                        'Title XPTitle 标题
                        'http://www.exiv2.org/tags.html

                        ImageProp.Id = 40091
                        ImageProp.Value = System.Text.Encoding.Unicode.GetBytes(ImageTitle.Text & Chr(0))
                        ' Type 1 is the EXIF BYTE type used for these tags; the 2 below is ASCII,
                        ' and the 3 in the rating block is SHORT.
                        ImageProp.Type = 1
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        'Image File Directory 修改时间
                        ImageProp.Id = 306
                        ' Tag 306 is also stamped with the current local time in the EXIF layout,
                        ' followed by a NUL.
                        ImageProp.Value = System.Text.Encoding.ASCII.GetBytes(Now.ToString("yyyy:MM:dd HH:mm:ss") & Chr(0))
                        ImageProp.Type = 2
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        ' The temporary copy goes to a fixed folder under the common application
                        ' data folder, created if absent; every save reuses the same temp.jpg and
                        ' overwrites it.
                        Dim sLocalTempFileName As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
                        If Not System.IO.Directory.Exists(sLocalTempFileName) Then
                            System.IO.Directory.CreateDirectory(sLocalTempFileName)
                        End If

                        sLocalTempFileName = System.IO.Path.Combine(sLocalTempFileName, "temp.jpg")

                        CurrentImage.Save(sLocalTempFileName, System.Drawing.Imaging.ImageFormat.Jpeg)

                        ' The source stream was opened with only read sharing, so it must be
                        ' closed before File.Copy can overwrite the file.
                        fs.Close()
                        fs.Dispose()

                        System.IO.File.Copy(sLocalTempFileName, ImageFileFullName, True)

                        CurrentImage.Dispose()

#End Region

                    End If
                    ' The saved text is now the file's, so Cancel returns to it.
                    TitleInImage = ImageTitle.Text
                Catch ex As Exception
                    ' On failure the exception message is shown, and TitleInImage keeps its old
                    ' value, so Cancel returns to the text read before.
                    MsgBox(ex.Message)
                Finally
                    If fs IsNot Nothing Then fs.Dispose()
                    If CurrentImage IsNot Nothing Then CurrentImage.Dispose()
                End Try
            End If

            ' The comment is written with the same three strategies as the title, using tag 40092.
            If UserChanged_Comment Then

                Dim fs As System.IO.FileStream = Nothing
                Dim CurrentImage As System.Drawing.Image = Nothing
                Try
#Region "Jpeg of Windows"
                    fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Dim decoder As New JpegBitmapDecoder(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                    Dim newimage As BitmapFrame = decoder.Frames(0)

                    Dim MetadataWriter As InPlaceBitmapMetadataWriter = newimage.CreateInPlaceBitmapMetadataWriter()

                    Dim successful As Boolean

                    MetadataWriter.Comment = ImageComment.Text
                    successful = MetadataWriter.TrySave()

                    fs.Close()
                    fs.Dispose()

                    If Not successful Then

                        fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                        decoder = New JpegBitmapDecoder(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                        newimage = decoder.Frames(0) 'TrySave
                        MetadataWriter = newimage.CreateInPlaceBitmapMetadataWriter()

                        MetadataWriter.SetQuery("/app1/ifd/{ushort=40092}", System.Text.Encoding.Unicode.GetBytes(ImageComment.Text & Chr(0)))

                        successful = MetadataWriter.TrySave()

                        fs.Close()
                        fs.Dispose()
                    End If

#End Region

                    If Not successful Then

#Region "Jpeg of Framework"
                        CurrentImage = My.Resources.i
                        Dim ImageProp As System.Drawing.Imaging.PropertyItem = CurrentImage.PropertyItems(0)

                        CurrentImage.Dispose()
                        fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

                        CurrentImage = System.Drawing.Image.FromStream(fs)

                        'Description XPComment 说明
                        ImageProp.Id = 40092
                        ImageProp.Value = System.Text.Encoding.Unicode.GetBytes(ImageComment.Text & Chr(0))
                        ImageProp.Type = 1
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        'Image File Directory 修改时间
                        ImageProp.Id = 306
                        ImageProp.Value = System.Text.Encoding.ASCII.GetBytes(Now.ToString("yyyy:MM:dd HH:mm:ss") & Chr(0))
                        ImageProp.Type = 2
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        Dim sLocalTempFileName As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
                        If Not System.IO.Directory.Exists(sLocalTempFileName) Then
                            System.IO.Directory.CreateDirectory(sLocalTempFileName)
                        End If

                        sLocalTempFileName = System.IO.Path.Combine(sLocalTempFileName, "temp.jpg")

                        CurrentImage.Save(sLocalTempFileName, System.Drawing.Imaging.ImageFormat.Jpeg)

                        fs.Close()
                        fs.Dispose()

                        System.IO.File.Copy(sLocalTempFileName, ImageFileFullName, True)

                        CurrentImage.Dispose()

#End Region
                    End If
                    CommentInImage = ImageComment.Text

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    If fs IsNot Nothing Then fs.Dispose()
                    If CurrentImage IsNot Nothing Then CurrentImage.Dispose()
                End Try
            End If

            ' The rating control tracks its own user changes, so no UserChanged flag is kept for
            ' the rating here.
            If ImageRating.ValueChangedByUser Then

                Dim fs As System.IO.FileStream = Nothing
                Dim CurrentImage As System.Drawing.Image = Nothing
                Try
#Region "Jpeg of Windows"
                    fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Dim decoder As New JpegBitmapDecoder(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                    Dim newimage As BitmapFrame = decoder.Frames(0)

                    Dim MetadataWriter As InPlaceBitmapMetadataWriter = newimage.CreateInPlaceBitmapMetadataWriter()

                    Dim successful As Boolean

                    ' Writes both forms at once: the Rating property from RatingValue1_5, and the
                    ' XMP rating as the text of RatingValue.
                    MetadataWriter.Rating = ImageRating.RatingValue1_5
                    MetadataWriter.SetQuery("/xmp/MicrosoftPhoto:Rating", ImageRating.RatingValue.ToString)
                    successful = MetadataWriter.TrySave()

                    fs.Close()
                    fs.Dispose()

                    If Not successful Then

                        fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                        decoder = New JpegBitmapDecoder(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                        newimage = decoder.Frames(0) 'TrySave
                        MetadataWriter = newimage.CreateInPlaceBitmapMetadataWriter()

                        ' The second strategy writes the two raw rating tags instead: 18246 from
                        ' RatingValue1_5 and 18249 from RatingValue.
                        MetadataWriter.SetQuery("/app1/ifd/{ushort=18246}", ImageRating.RatingValue1_5) '分级 window xp 中的用法
                        MetadataWriter.SetQuery("/app1/ifd/{ushort=18249}", ImageRating.RatingValue)

                        successful = MetadataWriter.TrySave()

                        fs.Close()
                        fs.Dispose()
                    End If

#End Region

                    If Not successful Then

#Region "Jpeg of Framework"
                        CurrentImage = My.Resources.i
                        Dim ImageProp As System.Drawing.Imaging.PropertyItem = CurrentImage.PropertyItems(0)

                        CurrentImage.Dispose()
                        fs = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

                        CurrentImage = System.Drawing.Image.FromStream(fs)
                        ImageProp.Id = 18246    '分级 window xp 中的用法
                        ' BitConverter gives the value's bytes in the machine's byte order, and
                        ' their count depends on the property's type; Len follows the array.
                        ImageProp.Value = System.BitConverter.GetBytes(ImageRating.RatingValue1_5)
                        ImageProp.Type = 3
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        ImageProp.Id = 18249    '分级 window xp 中的用法
                        ImageProp.Value = System.BitConverter.GetBytes(ImageRating.RatingValue)
                        ImageProp.Type = 3
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        'Image File Directory 修改时间
                        ImageProp.Id = 306
                        ImageProp.Value = System.Text.Encoding.ASCII.GetBytes(Now.ToString("yyyy:MM:dd HH:mm:ss") & Chr(0))
                        ImageProp.Type = 2
                        ImageProp.Len = ImageProp.Value.Length
                        CurrentImage.SetPropertyItem(ImageProp)

                        Dim TempFileName As String = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Photo-Selvotec")
                        If Not System.IO.Directory.Exists(TempFileName) Then
                            System.IO.Directory.CreateDirectory(TempFileName)
                        End If

                        TempFileName = System.IO.Path.Combine(TempFileName, "temp.jpg")

                        CurrentImage.Save(TempFileName, System.Drawing.Imaging.ImageFormat.Jpeg)

                        fs.Close()
                        fs.Dispose()


                        System.IO.File.Copy(TempFileName, ImageFileFullName, True)

                        CurrentImage.Dispose()

#End Region
                    End If
                    ' Setting the value makes it the one that Cancel's undo returns to.
                    ImageRating.RatingValue = ImageRating.RatingValue

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    If fs IsNot Nothing Then fs.Dispose()
                    If CurrentImage IsNot Nothing Then CurrentImage.Dispose()
                End Try
            End If

            ' Reset only on the path where the file existed, which is also the only path that set
            ' the wait cursor.
            Me.Cursor = Nothing
        End If

        ' Hidden in every case, even after a failed write or a missing file; the UserChanged flags
        ' are not cleared here.
        SavePanel.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

    ''' <summary>
    ''' The hint text block is visible only while the matching editor has focus; the title handlers
    ''' below do the same.
    ''' </summary>
    Private Sub ImageComment_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImageComment.GotFocus
        TextBlock_ImageComment.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ImageComment_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImageComment.LostFocus
        TextBlock_ImageComment.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ImageTitle_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImageTitle.GotFocus
        TextBlock_ImageTitle.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub ImageTitle_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ImageTitle.LostFocus
        TextBlock_ImageTitle.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub ImageComment_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles ImageComment.TextChanged
        ' Skips changes made by code during a load, and any made before the first load has set a
        ' path.
        If SettingValue Or ImageFileFullName = Nothing Then
            Exit Sub
        End If
        UserChanged_Comment = True
        SavePanel.Visibility = Windows.Visibility.Visible
        ' Switches from the placeholder brush to the normal one as soon as the user types.
        ImageComment.Foreground = TextColor
    End Sub

    Private Sub ImageTitle_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles ImageTitle.TextChanged
        If SettingValue Or ImageFileFullName = Nothing Then
            Exit Sub
        End If
        UserChanged_Title = True
        SavePanel.Visibility = Windows.Visibility.Visible
        ImageTitle.Foreground = TextColor
    End Sub

    ''' <summary>
    ''' Only shows the save panel; whether the rating is written is decided by
    ''' ImageRating.ValueChangedByUser in Save_Click.
    ''' </summary>
    Private Sub ImageRating_RatingValueChanged() Handles ImageRating.RatingValueChanged
        If SettingValue Or ImageFileFullName = Nothing Then
            Exit Sub
        End If

        SavePanel.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Cancel.Click

        ' Restores the title and comment from the values last read or saved.
        TextReset()
        SavePanel.Visibility = Windows.Visibility.Hidden
        UserChanged_Comment = False
        UserChanged_Title = False

        ' The rating is handed back to the control's own undo.
        ImageRating.UndoUserChanged()
    End Sub

    ''' <summary>
    ''' Restores the editors and forgets text edits; used at load and by Cancel.
    ''' </summary>
    Private Sub TextReset()
        SetTextBoxColor()
        ' Cleared after SetTextBoxColor, because assigning Text there raises TextChanged, which
        ' marks the fields as edited whenever SettingValue is False.
        UserChanged_Title = False
        UserChanged_Comment = False
    End Sub

    ''' <summary>
    ''' An empty stored value shows the placeholder in the default brush, and otherwise the stored
    ''' text in the normal brush. The brush is set after Text, so it replaces the one TextChanged
    ''' applies.
    ''' </summary>
    Private Sub SetTextBoxColor()
        If CommentInImage = Nothing Then
            ImageComment.Text = DefaultComment
            ImageComment.Foreground = TextColorDefault
        Else
            ImageComment.Text = CommentInImage
            ImageComment.Foreground = TextColor
        End If

        If TitleInImage = Nothing Then
            ImageTitle.Text = DefaultTitle
            ImageTitle.Foreground = TextColorDefault
        Else
            ImageTitle.Text = TitleInImage
            ImageTitle.Foreground = TextColor
        End If

        ' Hidden last, after the TextChanged events raised above may have shown it.
        SavePanel.Visibility = Windows.Visibility.Hidden
    End Sub

#Region "Image Bar"

    ''' <summary>
    ''' Size of the histogram area in device-independent units; the path's x runs from 0 to 160 and
    ''' y from 0 to 60.
    ''' </summary>
    Private Const ImageBarWidth As Integer = 160
    Private Const ImageBarHeight As Integer = 60

    ''' <summary>
    ''' Builds a luminance histogram of a small decoded copy of the file and draws it as a filled
    ''' outline in PathImageBar; any exception leaves the bar hidden.
    ''' </summary>
    Private Sub LoadImageBar()

        ' Shown again only once the new histogram is drawn.
        ImageBar.Visibility = Windows.Visibility.Hidden
        Try
            Dim fs As FileStream = New System.IO.FileStream(ImageFileFullName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

            Try

                Dim bi As BitmapImage = New BitmapImage()
                bi.BeginInit()
                bi.StreamSource = fs
                ' Setting both sizes decodes to 100 x 100 whatever the aspect ratio, so at most
                ' 10,000 pixels are counted.
                bi.DecodePixelWidth = 100
                bi.DecodePixelHeight = 100
                bi.EndInit()

                ' Bgra32 fixes the byte order to blue, green, red and alpha, four bytes per pixel,
                ' which the loop below relies on.
                Dim bgra As New FormatConvertedBitmap(bi, PixelFormats.Bgra32, Nothing, 0)

                ' One row is PixelWidth x 4 bytes, which is the stride passed to CopyPixels.
                Dim PixelBytes(bgra.PixelWidth * bgra.PixelHeight * 4 - 1) As Byte
                bgra.CopyPixels(PixelBytes, bgra.PixelWidth * 4, 0)

                ' 33 bins, 0 to 32: the luma divided by 8 is rounded on conversion to UInteger, so
                ' a luma of 252 or more lands in bin 32. For example, white (255) gives 31.875,
                ' rounded to 32, and mid grey (128) gives 16.
                Dim Histogram(32) As UInteger
                Dim BinIndex As UInteger
                Dim MaxBinCount As UInteger

                For i As UInteger = 0 To PixelBytes.Length - 1 Step 4
                    ' Pixels with alpha 0 or 1 are left out, so transparent areas do not count.
                    If PixelBytes(i + 3) > 1 Then
                        ' Standard 0.299, 0.587 and 0.114 luma weights, applied to red at offset
                        ' 2, green at offset 1 and blue at offset 0.
                        BinIndex = (PixelBytes(i + 2) * 0.299 + 0.587 * PixelBytes(i + 1) + 0.114 * PixelBytes(i)) / 8
                        Histogram(BinIndex) += 1
                        If Histogram(BinIndex) > MaxBinCount Then
                            MaxBinCount = Histogram(BinIndex)
                        End If
                    End If
                Next

                Dim pg As New PathGeometry

                Dim Segments As New PathSegmentCollection
                Dim Segment As LineSegment
                Dim CurvePoint As Point

                For i As Integer = 0 To 32
                    ' Bin i is placed at x = 5i (i x 160 / 32) and scaled so that the fullest bin
                    ' reaches y = 0, the top; an empty bin sits on the baseline y = 60.
                    CurvePoint = New Point((i * ImageBarWidth) / 32, ImageBarHeight - (Histogram(i) / MaxBinCount) * ImageBarHeight)
                    Segment = New LineSegment(CurvePoint, True)

                    Segments.Add(Segment.Clone)

                Next

                ' The last point drops to the bottom-right corner and the figure starts at the
                ' bottom-left, so closing it fills the area under the curve.
                CurvePoint = New Point(ImageBarWidth, ImageBarHeight)
                Segment = New LineSegment(CurvePoint, True)
                Segments.Add(Segment.Clone)

                pg.Figures.Add(New System.Windows.Media.PathFigure(New Point(0, ImageBarHeight), Segments, True))

                PathImageBar.Data = pg
                ImageBar.Visibility = Windows.Visibility.Visible

            Catch ex As Exception

            End Try
            ' Closed only after drawing; by then the pixels have been copied out and only the
            ' geometry is kept.
            Try
                fs.Close()
                fs.Dispose()
            Catch ex As Exception
            End Try

        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' ObservableCollection raises change notifications, so the bound list follows Clear and each
    ''' Add as they happen.
    ''' </summary>
    Friend Class ImageInfos
        Inherits ObservableCollection(Of ImageInfo)

    End Class

    ''' <summary>
    ''' One name-value row. The constructor stores strings, while the Object properties let a
    ''' binding set any value, which VB converts to String.
    ''' </summary>
    Friend Class ImageInfo
        Private _Name As String
        Private _Value As String

        Friend Sub New(ByVal Name As String, ByVal Value As String)
            _Name = Name
            _Value = Value
        End Sub


        Public Property Name() As Object
            Get
                Return _Name
            End Get
            Set(ByVal value As Object)
                _Name = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return _Value
            End Get
            Set(ByVal value As Object)
                _Value = value
            End Set
        End Property

        ''' <summary>
        ''' Name and value joined by a colon, so the dpi row with value "72,72" gives "dpi:72,72".
        ''' </summary>
        Public ReadOnly Property Tip() As Object
            Get
                Return _Name & ":" & _Value
            End Get
        End Property

    End Class

End Class
End Namespace
