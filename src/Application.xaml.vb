Class Application

    ''' <summary>
    ''' The files the program was started with; WindowMain opens the first of them that opens.
    ''' </summary>
    Friend Shared FileNames() As String

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        FileNames = e.Args
    End Sub

End Class
