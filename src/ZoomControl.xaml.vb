' A zoom slider with a button that steps it up. Clicking the button raises the slider by its large
' change, capped at the maximum, then re-raises the click. Every slider change is forwarded as
' ZoomValueChanged, including changes from the button or from ZoomValue.
Imports System
Imports System.Windows
Imports System.Windows.Controls

Namespace DrasaRix
Partial Public Class ZoomControl
    Inherits UserControl

    Public Sub New()
        Me.InitializeComponent()
        Me.button.ToolTip = My.Resources.UI_Text.ButtonZoom
    End Sub

#Region "公开属性"
    Friend Property ZoomValue() As Double '供外部访问的缩放值属性
        Get
            Return Me.ZoomSlider.Value
        End Get
        Set(value As Double)
            Me.ZoomSlider.Value = value
        End Set
    End Property


#End Region

    Public Delegate Sub EventHandler(ByVal sender As Object, e As System.Windows.RoutedEventArgs)

    <System.ComponentModel.Description("放大按钮按下"), System.ComponentModel.Category("Common Properties")>
    Friend Event ButtonZoom_click As EventHandler '放大按钮按下事件
    Friend Event ZoomValueChanged As RoutedPropertyChangedEventHandler(Of Double)
    Private Sub button_Click(sender As Object, e As RoutedEventArgs) Handles button.Click
        ' For example, with Value 8, LargeChange 5 and Maximum 10, zoomV is 13, so the slider is
        ' set to 10.
        Dim zoomV As Double = Me.ZoomSlider.Value + Me.ZoomSlider.LargeChange
        If zoomV > Me.ZoomSlider.Maximum Then
            Me.ZoomSlider.Value = Me.ZoomSlider.Maximum
        Else
            Me.ZoomSlider.Value = zoomV
        End If
        ' The slider value is set first, so ZoomValueChanged fires before this click event.
        RaiseEvent ButtonZoom_click(sender, e)
    End Sub

    Private Sub ZoomSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles ZoomSlider.ValueChanged
        ' The sender passed on is the slider, not this control.
        RaiseEvent ZoomValueChanged(sender, e)
    End Sub
End Class

End Namespace
