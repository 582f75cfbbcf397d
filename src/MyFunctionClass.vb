Namespace DrasaRix
Public Class MyFunctionClass

    ''' <summary>
    ''' The viewer's state kept between runs in My.Settings.
    ''' </summary>
    Public Class myState
        ''' <summary>
        ''' Nothing until first saved, which WindowMain takes as the first run.
        ''' </summary>
        Friend LastHomeByYearDate As Date
        Friend LastadBackDate As Date
        Friend LastUpdateDate As Date
        Friend WindowHeight As Double
        Friend WindowWidth As Double
        Friend WindowState As WindowState
        Friend Volume As Double
        ''' <summary>
        ''' How often the setup and logo buttons were used; their hints show while under 2.
        ''' </summary>
        Friend SettingTimes As Integer
        Friend PBYTimes As Integer
        ''' <summary>
        ''' The slideshow's fill-screen choice.
        ''' </summary>
        Friend IsFillScreen As Boolean

        Friend Sub Load()
            With My.Settings
                LastHomeByYearDate = .LastHomeByYearDate
                LastadBackDate = .LastadBackDate
                LastUpdateDate = .LastUpdateDate
                WindowHeight = .WindowHeight
                WindowWidth = .WindowWidth
                WindowState = .WindowState
                Volume = .Volume
                SettingTimes = .SettingTimes
                PBYTimes = .PBYTimes
                IsFillScreen = .IsFillScreen
            End With
        End Sub

        Friend Sub Save()
            With My.Settings
                .LastHomeByYearDate = LastHomeByYearDate
                .LastadBackDate = LastadBackDate
                .LastUpdateDate = LastUpdateDate
                .WindowHeight = WindowHeight
                .WindowWidth = WindowWidth
                .WindowState = WindowState
                .Volume = Volume
                .SettingTimes = SettingTimes
                .PBYTimes = PBYTimes
                .IsFillScreen = IsFillScreen
                .Save()
            End With
        End Sub

        ''' <summary>
        ''' Puts every value back to its default, the same as in Settings.Designer.vb.
        ''' </summary>
        Friend Sub SetViewerDefault()
            LastHomeByYearDate = Nothing
            LastadBackDate = Nothing
            LastUpdateDate = Nothing
            WindowHeight = 600
            WindowWidth = 800
            WindowState = Windows.WindowState.Normal
            Volume = 0.5
            SettingTimes = 0
            PBYTimes = 0
            IsFillScreen = False
        End Sub
    End Class

    ''' <summary>
    ''' The user's settings, kept in My.Settings. A new object holds the defaults, the same as in
    ''' Settings.Designer.vb.
    ''' </summary>
    Public Class mySetting
        Friend IsWideScreen As Boolean = False
        Friend CacheImage As Boolean = True
        Friend ShowVideo As Boolean = True
        Friend AutoPlayVideo As Boolean = True
        Friend ShowTitleInSlide As Boolean = True
        Friend ButtonSize As Double = 48
        Friend SkinStyle As SkinStyles = SkinStyles.Default

        ''' <summary>
        ''' One value for each skin dictionary, ResourceDictionary plus the value's name.
        ''' </summary>
        Public Enum SkinStyles
            [Default]
            Dark
        End Enum

        Friend Shared Function GetSkinStyleName(ByVal SkinStyle As SkinStyles) As String
            Return "ResourceDictionary" & SkinStyle.ToString
        End Function

        Friend Sub GetValue(ByVal other As mySetting)
            IsWideScreen = other.IsWideScreen
            CacheImage = other.CacheImage
            ShowVideo = other.ShowVideo
            AutoPlayVideo = other.AutoPlayVideo
            ShowTitleInSlide = other.ShowTitleInSlide
            ButtonSize = other.ButtonSize
            SkinStyle = other.SkinStyle
        End Sub

        Friend Sub Load()
            With My.Settings
                IsWideScreen = .IsWideScreen
                CacheImage = .CacheImage
                ShowVideo = .ShowVideo
                AutoPlayVideo = .AutoPlayVideo
                ShowTitleInSlide = .ShowTitleInSlide
                ButtonSize = .ButtonSize
                SkinStyle = .SkinStyle
            End With
        End Sub

        Friend Sub Save()
            With My.Settings
                .IsWideScreen = IsWideScreen
                .CacheImage = CacheImage
                .ShowVideo = ShowVideo
                .AutoPlayVideo = AutoPlayVideo
                .ShowTitleInSlide = ShowTitleInSlide
                .ButtonSize = ButtonSize
                .SkinStyle = SkinStyle
                .Save()
            End With
        End Sub
    End Class

    ''' <summary>
    ''' Stands in for the report to the maker's ad service, which is not rebuilt: it takes the
    ''' value and reports nothing.
    ''' </summary>
    Friend Shared Sub CheckTrueFB(ByVal adback As Boolean)
    End Sub

End Class
End Namespace
