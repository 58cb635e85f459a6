Imports System.Configuration

Namespace My

    ''' <summary>
    ''' The program's settings, read from BrireNix.exe.config (App.config).
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' A single shared instance wrapped by SettingsBase.Synchronized, so that reads from
        ''' several threads are thread-safe; every caller of My.Settings gets this same object.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings()), MySettings)

        ''' <summary>
        ''' Application-scoped, so the value comes from the config file and cannot be saved back at
        ''' run time.
        ''' </summary>
        <ApplicationScopedSetting(), DefaultSettingValue("")>
        Public ReadOnly Property SignInUserName As String
            Get
                ' The indexer is keyed by the setting's name and returns Object, so the key must
                ' match the property name exactly; CStr turns it into the string.
                Return CStr(Me("SignInUserName"))
            End Get
        End Property

        <ApplicationScopedSetting(), DefaultSettingValue("")>
        Public ReadOnly Property SignInUserType As String
            Get
                Return CStr(Me("SignInUserType"))
            End Get
        End Property

        ''' <summary>The web pages (scheme, host and port; comma-separated) that may call the HTTP bridge.</summary>
        <ApplicationScopedSetting(), DefaultSettingValue("https://app.scanportal.example")>
        Public ReadOnly Property AllowedOrigins As String
            Get
                ' One string holding every allowed origin, separated by commas.
                Return CStr(Me("AllowedOrigins"))
            End Get
        End Property
    End Class

    Friend Module MySettingsProperty
        ''' <summary>
        ''' Gives My.Settings access to the one shared Default instance.
        ''' </summary>
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module

End Namespace
