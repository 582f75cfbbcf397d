' Provides a WPF user control with a logo button, a popup menu and two hint popups, used to open
' the currently shown image in external programs. The host sets ImageFileName, and each click
' handler raises its own event first. The launch handlers then start an executable with that image
' path as a quoted argument. Check_PB and Check_FB look up the two optional programs' paths only
' when the control gets focus or the mouse enters it. A found path is kept in PB or FB, and when
' nothing is found the matching menu entry is collapsed.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.IO

Namespace DrasaRix
''' <summary>
''' PBY或FBY按钮类
''' </summary>
<Description("Logo按钮及弹出菜单控件")> _
Partial Public Class PBYButton : Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' 当前图片的文件名
    ''' </summary>
    ''' <remarks></remarks>
    Private Image_FileName As String = ""
    ''' <summary>
    ''' Setup按钮已经显示的次数
    ''' </summary>
    ''' <remarks></remarks>
    Friend SetupTimes As Int32
    ''' <summary>
    ''' 按钮已经显示的次数
    ''' </summary>
    ''' <remarks></remarks>
    Friend PBYButtonTimes As Int32
    ''' <summary>
    ''' Photo_Bon程序的路径
    ''' </summary>
    ''' <remarks></remarks>
    Private PB As String = Nothing
    ''' <summary>
    ''' Face_Bon程序的路径
    ''' </summary>
    ''' <remarks></remarks>
    Private FB As String = Nothing

    ''' <summary>
    ''' Tooltips and captions come from the localized resource class, so they follow the UI culture
    ''' in effect when the control is constructed.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        '设置字符资源的tooltip
        Me.ButtonPBYIcon.ToolTip = My.Resources.UI_Text.MyControlPBYButton_PBYIconToolTip
        Me.HomePage.ToolTip = My.Resources.UI_Text.MyControlPBYButton_HomePage_ToolTip

        Me.Setup.ToolTip = My.Resources.UI_Text.MyControlPBYButton_Setup_ToolTip
        Me.About.ToolTip = My.Resources.UI_Text.MyControlPBYButton_About_ToolTip

        Me.InfoPBYButton.Text = My.Resources.UI_Text.InfoPBYButton
        Me.InfoButtonSetup.Text = My.Resources.UI_Text.InfoButtonSetup
    End Sub

    ''' <summary>
    ''' The value is used as-is in every launch, wrapped in double quotes but not checked for
    ''' existence.
    ''' </summary>
    <Description("当前显示的图片文件名"), Category("Common Properties")> _
    Friend Property ImageFileName() As String
        Get
            Return Me.Image_FileName
        End Get
        Set(ByVal value As String)
            Me.Image_FileName = value
        End Set
    End Property


    Private Sub Me_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' 显示setup按钮的使用提示
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowInfoSetup(ByVal Times As Int32)
        ' Any count below 2 opens the hint, including negative values, so with the default of 0
        ' the hint appears on every mouse entry until the count reaches 2.
        If (Times < 2) Then
            popup2.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' 显示PBY按钮的使用提示
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ShowInfoPBYButton(ByVal Times As Int32)
        If (Times < 2) Then
            popup1.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' 主按钮按下事件
    ''' </summary>
    ''' <remarks></remarks>
    <Description("棒片大头帖按钮按下"), Category("Common Properties")> _
    Friend Event ButtonPBY_click As EventHandler
    ''' <summary>
    ''' 关于按钮按下事件
    ''' </summary>
    ''' <remarks></remarks>
    <Description("关于按钮按下"), Category("Common Properties")> _
    Friend Event ButtonAbout_click As EventHandler
    ''' <summary>
    ''' 设置按钮按下事件
    ''' </summary>
    ''' <remarks></remarks>
    <Description("设置按钮按下"), Category("Common Properties")> _
    Friend Event ButtonSetup_click As EventHandler

    ''' <summary>
    ''' Photo_Bon或Face_Bon按钮按下的事件
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event ButtonPBFB_Click As System.Windows.RoutedEventHandler


    ''' <summary>
    ''' 启动Photo-Bonny2并打开当前图片
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub PBY_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The event is raised before the launch, so listeners run even when starting the program
        ' fails.
        RaiseEvent ButtonPBY_click(sender, e)

        Try
            ' The executable is looked for directly in the application folder. Chr(34) wraps the
            ' file name in double quotes so a path containing spaces reaches the program as one
            ' argument. Any exception from Process.Start is swallowed, so a missing executable
            ' produces no visible reaction.
            System.Diagnostics.Process.Start(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Photo-Selvotec.exe"), Chr(34) & Image_FileName & Chr(34))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' 打开设置窗口
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Setup_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Setup.Click
        RaiseEvent ButtonSetup_click(sender, e)
    End Sub

    ''' <summary>
    ''' 打开About窗口
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub About_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles About.Click
        RaiseEvent ButtonAbout_click(sender, e)
    End Sub

    ''' <summary>
    ''' 检查Photo_Bon的路径
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Check_PB()
        '检查Photo_Bon的路径
        If (PB = Nothing) Then
            ' VB's = treats a Nothing String and "" as equal, so this block runs before the first
            ' search and again after a failed one (PB = ""). Only a found path stops later
            ' searches; a missing program is searched for again on each focus or mouse entry.
            Dim PB_FileInfo_New As FileInfo
            'PB1
            PB_FileInfo_New = New FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Photo-Bon2\Photo-Bon2.exe"))
            If (PB_FileInfo_New.Exists) Then
                PB = PB_FileInfo_New.FullName
                Photo_Bon.ToolTip = My.Resources.UI_Text.Photo_Bon
                GoTo EndCheck
            End If
            'PB2
            PB_FileInfo_New = New FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Photo-Bon\Photo-Bon.exe"))
            If (PB_FileInfo_New.Exists) Then
                PB = PB_FileInfo_New.FullName
                Photo_Bon.ToolTip = My.Resources.UI_Text.Photo_Bon
                GoTo EndCheck
            End If
            'PBY
            PB_FileInfo_New = New FileInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Photo-Bon Free Trial.exe"))
            If (PB_FileInfo_New.Exists) Then
                PB = PB_FileInfo_New.FullName
                Photo_Bon.ToolTip = My.Resources.UI_Text.Photo_Bon_Free_Trial
                GoTo EndCheck
            End If
            'PBP
            PB_FileInfo_New = New FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Photo-Bon Free Trial\Photo-Bon Free Trial.exe"))
            If (PB_FileInfo_New.Exists) Then
                PB = PB_FileInfo_New.FullName
                Photo_Bon.ToolTip = My.Resources.UI_Text.Photo_Bon_Free_Trial
                GoTo EndCheck
            End If
            ' Reached only when none of the four files exists. Collapsing the entry keeps the user
            ' from clicking a launch button that has no path.
            PB = ""
            Photo_Bon.Visibility = Windows.Visibility.Collapsed
EndCheck:
        End If
    End Sub

    ''' <summary>
    ''' 检查Face_Bon的路径
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Check_FB()
        '检查Face_Bon的路径
        If (FB = Nothing) Then
            ' Same first-match search as Check_PB. The tooltip set tells which edition was found,
            ' and FB keeps the full path for Face_Bon_Click.
            Dim FB_FileInfo_New As FileInfo
            'FBP
            FB_FileInfo_New = New FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Face-Bon Pro\Face-Bon Pro.exe"))
            If (FB_FileInfo_New.Exists) Then
                FB = FB_FileInfo_New.FullName
                Face_Bon.ToolTip = My.Resources.UI_Text.Face_Bon_pro
                GoTo EndCheck
            End If
            'FB
            FB_FileInfo_New = New FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Face-Bon\Face-Bon.exe"))
            If (FB_FileInfo_New.Exists) Then
                FB = FB_FileInfo_New.FullName
                Face_Bon.ToolTip = My.Resources.UI_Text.Face_Bon
                GoTo EndCheck
            End If
            'FBY
            FB_FileInfo_New = New FileInfo(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Face-BonFreeTrial\Face-BonFreeTrial.exe"))
            If (FB_FileInfo_New.Exists) Then
                FB = FB_FileInfo_New.FullName
                Face_Bon.ToolTip = My.Resources.UI_Text.Face_Bon_Free_Trial
                GoTo EndCheck
            End If
            'FBP
            FB_FileInfo_New = New FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath), "Face-Bon Free Trial\Face-BonFreeTrial.exe"))
            If (FB_FileInfo_New.Exists) Then
                FB = FB_FileInfo_New.FullName
                Face_Bon.ToolTip = My.Resources.UI_Text.Face_Bon_Free_Trial
                GoTo EndCheck
            End If
            ' As in Check_PB, "" counts as Nothing on the next call, so the search repeats while
            ' nothing is found.
            FB = ""
            Face_Bon.Visibility = Windows.Visibility.Collapsed
EndCheck:
        End If
    End Sub


    ''' <summary>
    ''' 获得焦点，检查Photo_Bon和Face_Bon路径
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PBYButton_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        ' Both paths are resolved here so tooltips and visibility are settled before the menu
        ' entries are used.
        Check_PB()
        Check_FB()
    End Sub


    ''' <summary>
    ''' 鼠标移上，检查两个按钮的可用性
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PBYButton_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter, popup1.MouseEnter
        ' This handler is also attached to popup1's MouseEnter, so pointing at the hint popup runs
        ' the hint check and both path searches again.
        ShowInfoPBYButton(Me.PBYButtonTimes)
        Check_PB()
        Check_FB()
    End Sub

    ''' <summary>
    ''' 用Photo_Bon打开当前图片
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Photo_Bon_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Photo_Bon.Click
        ' Raised for both launch buttons, with sender telling them apart.
        RaiseEvent ButtonPBFB_Click(sender, e)
        ' The program is launched only when a path was found. As in PBY_Click, a failure of
        ' Process.Start (a stale path, a program that fails to start) is swallowed.
        If PB <> Nothing AndAlso PB <> "" Then
            Try
                Process.Start(PB, Chr(34) & Image_FileName & Chr(34))
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' 用Face_Bon打开当前图片
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Face_Bon_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Face_Bon.Click
        RaiseEvent ButtonPBFB_Click(sender, e)
        ' Mirrors Photo_Bon_Click, using the FB path found by Check_FB.
        If FB <> Nothing AndAlso FB <> "" Then
            Try
                Process.Start(FB, Chr(34) & Image_FileName & Chr(34))
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' 打开默认浏览器到Photo-Bon网站
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub HomePage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles HomePage.Click
        Try
            ' A culture name such as "zh-CN" selects the first page; ToLower lets "ZH-TW" match
            ' too. Any other name, including the invariant culture's, gets the second page. The
            ' name is appended as the L query value. Any failure to open is ignored.
            Dim CurrentLanguage As String = Threading.Thread.CurrentThread.CurrentUICulture.Name
            If CurrentLanguage.ToLower.StartsWith("zh") Then
                Process.Start("http://www.viewer-home.example/?utm_source=PBY2&utm_medium=HomePageButton&utm_content=UI_Click&utm_campaign=PBY2&L=" & CurrentLanguage)
            Else
                Process.Start("http://www.viewer-home.example/en/?utm_source=PBY2&utm_medium=HomePageButton&utm_content=UI_Click&utm_campaign=PBY2&L=" & CurrentLanguage)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closing the menu popup also closes the setup hint, which would otherwise stay open.
    ''' </summary>
    Private Sub popup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles popup.Closed
        Me.popup2.IsOpen = False
    End Sub

    Private Sub Setup_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Setup.MouseEnter
        ' Uses the same below-2 threshold as the logo hint, with its own counter.
        ShowInfoSetup(Me.SetupTimes)
    End Sub

    Private Sub PBYButton1_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles PBYButton1.MouseLeave, popup1.MouseLeave
        ' Leaving either the logo button or its hint popup closes the hint.
        popup1.IsOpen = False
    End Sub

    ''' <summary>
    ''' This nested delegate shadows System.EventHandler inside the class, so the three click events
    ''' declared As EventHandler take RoutedEventArgs. That is why RaiseEvent can pass the routed
    ''' click arguments straight through under Option Strict.
    ''' </summary>
    Public Delegate Sub EventHandler(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

End Class
End Namespace
