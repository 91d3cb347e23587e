Namespace My
    ' The user settings of Settings.settings; the chosen difficulty is kept between launches.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DifficultyLevel() As String
            Get
                Return CType(Me("DifficultyLevel"), String)
            End Get
            Set(value As String)
                Me("DifficultyLevel") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Bury_Treasure.My.MySettings
            Get
                Return Global.Bury_Treasure.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
