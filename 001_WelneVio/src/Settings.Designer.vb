Namespace My
    ''' <summary>
    ''' Application settings.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly m_Default As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return m_Default
            End Get
        End Property

        ''' <summary>File name of the user's LocalDB database under LocalDBPath; ~USER~ stands for the user name.</summary>
        <Global.System.Configuration.ApplicationScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("IDV_BasisData_~USER~.mdf")>
        Public ReadOnly Property BasisData As String
            Get
                Return CStr(Me("BasisData"))
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As Global.WelneVio.My.MySettings
            Get
                Return Global.WelneVio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
