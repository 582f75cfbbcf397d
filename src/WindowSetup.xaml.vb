
Namespace DrasaRix
''' <summary>
''' The setup dialog. Every change goes straight into mySetting, which the owner hands in and keeps
''' a copy of to undo a cancelled dialog.
''' </summary>
Public Class WindowSetup

    Friend mySetting As MyFunctionClass.mySetting

    ''' <summary>
    ''' Set by the Default button, so that on OK the owner also resets the saved viewer state.
    ''' </summary>
    Friend SetDefault As Boolean = False

    Friend Event ButtonSizeChanged(ByVal value As Double)
    Friend Event IsWideScreenChanged(ByVal value As Boolean)
    Friend Event SkinStyleChanged(ByVal value As Integer)

    ''' <summary>
    ''' True until the controls show mySetting, so that the values they start with, and those set
    ''' while filling them, write nothing back.
    ''' </summary>
    Private Filling As Boolean = True

    Public Sub New()
        InitializeComponent()

        Me.Title = My.Resources.UI_Text.WindowSetupTitle
        TextButtonSize.Text = My.Resources.UI_Text.Setup_ButtonSize
        CheckIsWideScreen.Content = My.Resources.UI_Text.Setup_IsWideScreen
        CheckCacheImage.Content = My.Resources.UI_Text.Setup_CacheImage
        CheckShowVideo.Content = My.Resources.UI_Text.Setup_ShowVideo
        CheckAutoPlayVideo.Content = My.Resources.UI_Text.Setup_AutoPlayVideo
        CheckShowTitleInSlide.Content = My.Resources.UI_Text.Setup_ShowTitleInSlide
        TextSkinStyle.Text = My.Resources.UI_Text.Setup_SkinStyle
        ' In the order of MyFunctionClass.mySetting.SkinStyles, so that the index is the value.
        ComboSkinStyle.Items.Add(My.Resources.UI_Text.Setup_SkinStyle_Default)
        ComboSkinStyle.Items.Add(My.Resources.UI_Text.Setup_SkinStyle_Dark)
        ButtonDefault.Content = My.Resources.UI_Text.ButtonDefault
        ButtonOK.Content = My.Resources.UI_Text.ButtonOK
        ButtonCancel.Content = My.Resources.UI_Text.ButtonCancel
    End Sub

    Private Sub WindowSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ShowSetting(mySetting)
        Filling = False
    End Sub

    ''' <summary>
    ''' Once Filling is off, each control that changes writes into mySetting through its handler.
    ''' </summary>
    Private Sub ShowSetting(ByVal Setting As MyFunctionClass.mySetting)
        SliderButtonSize.Value = Setting.ButtonSize
        CheckIsWideScreen.IsChecked = Setting.IsWideScreen
        CheckCacheImage.IsChecked = Setting.CacheImage
        CheckShowVideo.IsChecked = Setting.ShowVideo
        CheckAutoPlayVideo.IsChecked = Setting.AutoPlayVideo
        CheckShowTitleInSlide.IsChecked = Setting.ShowTitleInSlide
        ComboSkinStyle.SelectedIndex = Setting.SkinStyle
    End Sub

    Private Sub SliderButtonSize_ValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double)) Handles SliderButtonSize.ValueChanged
        If Filling Then Exit Sub
        mySetting.ButtonSize = SliderButtonSize.Value
        RaiseEvent ButtonSizeChanged(mySetting.ButtonSize)
    End Sub

    Private Sub CheckIsWideScreen_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckIsWideScreen.Checked, CheckIsWideScreen.Unchecked
        If Filling Then Exit Sub
        mySetting.IsWideScreen = CheckIsWideScreen.IsChecked
        RaiseEvent IsWideScreenChanged(mySetting.IsWideScreen)
    End Sub

    Private Sub CheckBox_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CheckCacheImage.Checked, CheckCacheImage.Unchecked, CheckShowVideo.Checked, CheckShowVideo.Unchecked, CheckAutoPlayVideo.Checked, CheckAutoPlayVideo.Unchecked, CheckShowTitleInSlide.Checked, CheckShowTitleInSlide.Unchecked
        If Filling Then Exit Sub
        mySetting.CacheImage = CheckCacheImage.IsChecked
        mySetting.ShowVideo = CheckShowVideo.IsChecked
        mySetting.AutoPlayVideo = CheckAutoPlayVideo.IsChecked
        mySetting.ShowTitleInSlide = CheckShowTitleInSlide.IsChecked
    End Sub

    Private Sub ComboSkinStyle_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ComboSkinStyle.SelectionChanged
        If Filling Then Exit Sub
        mySetting.SkinStyle = ComboSkinStyle.SelectedIndex
        RaiseEvent SkinStyleChanged(ComboSkinStyle.SelectedIndex)
    End Sub

    Private Sub ButtonDefault_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonDefault.Click
        ShowSetting(New MyFunctionClass.mySetting)
        SetDefault = True
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonOK.Click
        Me.DialogResult = True
    End Sub

End Class
End Namespace
