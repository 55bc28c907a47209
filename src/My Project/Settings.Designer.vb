Namespace My

    ''' <summary>
    ''' The program keeps its settings in appSettings; My.Settings is the plain settings class that Reload is called on.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ZenneTec.My.MySettings
            Get
                Return Global.ZenneTec.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
