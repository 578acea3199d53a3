Namespace My

    ''' <summary>
    ''' The user-scoped settings that frmMain saves and restores: the source, destination, image
    ''' and log locations and the county name.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SourceServer() As String
            Get
                Return CType(Me("SourceServer"), String)
            End Get
            Set(value As String)
                Me("SourceServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SourceData() As String
            Get
                Return CType(Me("SourceData"), String)
            End Get
            Set(value As String)
                Me("SourceData") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DestServer() As String
            Get
                Return CType(Me("DestServer"), String)
            End Get
            Set(value As String)
                Me("DestServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DestDatabase() As String
            Get
                Return CType(Me("DestDatabase"), String)
            End Get
            Set(value As String)
                Me("DestDatabase") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LogFolder() As String
            Get
                Return CType(Me("LogFolder"), String)
            End Get
            Set(value As String)
                Me("LogFolder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ImageLocation() As String
            Get
                Return CType(Me("ImageLocation"), String)
            End Get
            Set(value As String)
                Me("ImageLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ImageDestLocation() As String
            Get
                Return CType(Me("ImageDestLocation"), String)
            End Get
            Set(value As String)
                Me("ImageDestLocation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SourceText() As String
            Get
                Return CType(Me("SourceText"), String)
            End Get
            Set(value As String)
                Me("SourceText") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SharedServer() As String
            Get
                Return CType(Me("SharedServer"), String)
            End Get
            Set(value As String)
                Me("SharedServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SourceDataFile() As String
            Get
                Return CType(Me("SourceDataFile"), String)
            End Get
            Set(value As String)
                Me("SourceDataFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ProjectCounty() As String
            Get
                Return CType(Me("ProjectCounty"), String)
            End Get
            Set(value As String)
                Me("ProjectCounty") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.AllaNia.My.MySettings
            Get
                Return Global.AllaNia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
