Namespace My

    ''' <summary>
    ''' The application settings of EDKB20, read from the applicationSettings section of EDKB20.exe.config.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/tmp/EDKB09/")>
        Public ReadOnly Property Path_to_EDKB09() As String
            Get
                Return CType(Me("Path_to_EDKB09"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("30")>
        Public ReadOnly Property aelter_als() As Integer
            Get
                Return CType(Me("aelter_als"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("FALSE")>
        Public ReadOnly Property DebugMode() As String
            Get
                Return CType(Me("DebugMode"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("FALSE")>
        Public ReadOnly Property Use_Create_Date() As String
            Get
                Return CType(Me("Use_Create_Date"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("TRUE")>
        Public ReadOnly Property Use_Modified_Date() As String
            Get
                Return CType(Me("Use_Modified_Date"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("TRUE")>
        Public ReadOnly Property WriteLog() As String
            Get
                Return CType(Me("WriteLog"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("edoka-betrieb@localhost")>
        Public ReadOnly Property MailEmpfaenger() As String
            Get
                Return CType(Me("MailEmpfaenger"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/tmp/EDKB20.log")>
        Public ReadOnly Property LogFile() As String
            Get
                Return CType(Me("LogFile"), String)
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.EDKB20.My.MySettings
            Get
                Return Global.EDKB20.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
