
Namespace DrasaRix
''' <summary>
''' Plays one video with a play/pause button and a volume slider. It shows only while it has a
''' video.
''' </summary>
Public Class VideoControl

    Public Event MediaEnded(ByVal sender As Object, ByVal e As RoutedEventArgs)

    ''' <summary>
    ''' A Uri loads that video and shows the control; Nothing stops it and collapses the control.
    ''' </summary>
    Friend Property VideoSource() As Uri
        Get
            Return Media.Source
        End Get
        Set(ByVal value As Uri)
            VideoStop()
            Media.Source = value
            If value Is Nothing Then
                Me.Visibility = Visibility.Collapsed
            Else
                Me.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    ''' <summary>
    ''' The player's volume, from 0 to 1; the slider is bound to it.
    ''' </summary>
    Friend Property VideoVolume() As Double
        Get
            Return Media.Volume
        End Get
        Set(ByVal value As Double)
            Media.Volume = value
        End Set
    End Property

    ''' <summary>
    ''' Checking the button starts the video through its Checked handler.
    ''' </summary>
    Friend Sub PlayVideo()
        ButtonPlay.IsChecked = True
    End Sub

    Friend Sub VideoStop()
        ButtonPlay.IsChecked = False
        Media.Stop()
    End Sub

    Private Sub ButtonPlay_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonPlay.Checked
        Media.Play()
    End Sub

    Private Sub ButtonPlay_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ButtonPlay.Unchecked
        Media.Pause()
    End Sub

    ''' <summary>
    ''' Rewinds, so that the button plays the video again from the start, then tells the owner.
    ''' </summary>
    Private Sub Media_MediaEnded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Media.MediaEnded
        VideoStop()
        RaiseEvent MediaEnded(Me, e)
    End Sub

End Class
End Namespace
