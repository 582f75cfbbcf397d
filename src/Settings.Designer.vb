Option Strict On
Option Explicit On

Namespace DrasaRix

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class Settings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings), Settings)

        Public Shared ReadOnly Property [Default]() As Settings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property LastHomeByYearDate() As Date
            Get
                Return CType(Me("LastHomeByYearDate"),Date)
            End Get
            Set
                Me("LastHomeByYearDate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property LastadBackDate() As Date
            Get
                Return CType(Me("LastadBackDate"),Date)
            End Get
            Set
                Me("LastadBackDate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
        Public Property LastUpdateDate() As Date
            Get
                Return CType(Me("LastUpdateDate"),Date)
            End Get
            Set
                Me("LastUpdateDate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("600")>  _
        Public Property WindowHeight() As Double
            Get
                Return CType(Me("WindowHeight"),Double)
            End Get
            Set
                Me("WindowHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("800")>  _
        Public Property WindowWidth() As Double
            Get
                Return CType(Me("WindowWidth"),Double)
            End Get
            Set
                Me("WindowWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Normal")>  _
        Public Property WindowState() As Global.System.Windows.WindowState
            Get
                Return CType(Me("WindowState"),Global.System.Windows.WindowState)
            End Get
            Set
                Me("WindowState") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.5")>  _
        Public Property Volume() As Double
            Get
                Return CType(Me("Volume"),Double)
            End Get
            Set
                Me("Volume") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property SettingTimes() As Integer
            Get
                Return CType(Me("SettingTimes"),Integer)
            End Get
            Set
                Me("SettingTimes") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property PBYTimes() As Integer
            Get
                Return CType(Me("PBYTimes"),Integer)
            End Get
            Set
                Me("PBYTimes") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property IsFillScreen() As Boolean
            Get
                Return CType(Me("IsFillScreen"),Boolean)
            End Get
            Set
                Me("IsFillScreen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property IsWideScreen() As Boolean
            Get
                Return CType(Me("IsWideScreen"),Boolean)
            End Get
            Set
                Me("IsWideScreen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property CacheImage() As Boolean
            Get
                Return CType(Me("CacheImage"),Boolean)
            End Get
            Set
                Me("CacheImage") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ShowVideo() As Boolean
            Get
                Return CType(Me("ShowVideo"),Boolean)
            End Get
            Set
                Me("ShowVideo") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property AutoPlayVideo() As Boolean
            Get
                Return CType(Me("AutoPlayVideo"),Boolean)
            End Get
            Set
                Me("AutoPlayVideo") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ShowTitleInSlide() As Boolean
            Get
                Return CType(Me("ShowTitleInSlide"),Boolean)
            End Get
            Set
                Me("ShowTitleInSlide") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("48")>  _
        Public Property ButtonSize() As Double
            Get
                Return CType(Me("ButtonSize"),Double)
            End Get
            Set
                Me("ButtonSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Default")>  _
        Public Property SkinStyle() As Global.DrasaRix.MyFunctionClass.mySetting.SkinStyles
            Get
                Return CType(Me("SkinStyle"),Global.DrasaRix.MyFunctionClass.mySetting.SkinStyles)
            End Get
            Set
                Me("SkinStyle") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.DrasaRix.Settings
            Get
                Return Global.DrasaRix.Settings.Default
            End Get
        End Property
    End Module
End Namespace
