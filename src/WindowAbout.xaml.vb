' About window that fills its title, body and OK-button text from localized resources with the
' version inserted, moves when dragged, and opens a web page when the title is clicked.
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Threading

Namespace DrasaRix
Public Class WindowAbout

    Public Sub New(ByVal Version As String)
        InitializeComponent()

        Me.Title = My.Resources.UI_Text.WindowMainTitle
        ' Each "$v" in the resource text becomes the caller's version, so "About $v" with "2.1"
        ' reads "About 2.1".
        TextTitle.Text = My.Resources.UI_Text.WindowAboutTextTitle.Replace("$v", Version)
        TextContent.Text = My.Resources.UI_Text.WindowAboutTextContent
        button.Content = My.Resources.UI_Text.ButtonOK

    End Sub

    Private Sub WindowAbout_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        Try
            ' DragMove throws unless the left button is down, so the exception is swallowed.
            DragMove()
        Catch ex As Exception

        End Try
    End Sub


    Private Sub TextTitle_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles TextTitle.MouseDown
        Try
            Dim Language As String = System.Threading.Thread.CurrentThread.CurrentUICulture.Name
            ' Cultures like "zh-CN" or "zh-TW" get the first page; all others get the English
            ' path.
            If Language.ToLower.StartsWith("zh") Then
                Process.Start("http://www.vendor-site.example/?utm_source=PBY2&utm_medium=About&utm_content=About&utm_campaign=PBY2&L=" & Language)
            Else
                Process.Start("http://www.vendor-site.example/en/?utm_source=PBY2&utm_medium=About&utm_content=About&utm_campaign=PBY2&L=" & Language)
            End If
            ' Stops the click from bubbling to the window's MouseDown and starting a drag.
            e.Handled = True
        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
