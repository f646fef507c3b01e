Namespace My
    ''' <summary>
    ''' The service's application settings, read from QUALAVEX.exe.config.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' The folder the agent keeps its files and logs in; environment variables are expanded.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property BasePath() As String
            Get
                Return CType(Me("BasePath"), String)
            End Get
        End Property
    End Class
End Namespace
