Namespace My
    <Global.System.Configuration.SettingsProvider(GetType(Global.System.Configuration.LocalFileSettingsProvider))>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ' Addresses of outside services: the default is the address in the code; a PhotoPPK.exe.config or a test points them elsewhere.
        '<settings>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://api.4dmapper.com")>
        Public Property FourDMapperApi() As String
            Get
                Return CStr(Me("FourDMapperApi"))
            End Get
            Set(value As String)
                Me("FourDMapperApi") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://app.4dmapper.com")>
        Public Property FourDMapperApp() As String
            Get
                Return CStr(Me("FourDMapperApp"))
            End Get
            Set(value As String)
                Me("FourDMapperApp") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://cdnsec-a.4dmapper.com")>
        Public Property FourDMapperCdn() As String
            Get
                Return CStr(Me("FourDMapperCdn"))
            End Get
            Set(value As String)
                Me("FourDMapperCdn") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://developer.api.autodesk.com")>
        Public Property AutodeskApi() As String
            Get
                Return CStr(Me("AutodeskApi"))
            End Get
            Set(value As String)
                Me("AutodeskApi") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://portal.example")>
        Public Property LicenceServer() As String
            Get
                Return CStr(Me("LicenceServer"))
            End Get
            Set(value As String)
                Me("LicenceServer") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://portal.example")>
        Public Property UpdateServer() As String
            Get
                Return CStr(Me("UpdateServer"))
            End Get
            Set(value As String)
                Me("UpdateServer") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("time.vendor.example")>
        Public Property NtpServer() As String
            Get
                Return CStr(Me("NtpServer"))
            End Get
            Set(value As String)
                Me("NtpServer") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://portal.example")>
        Public Property PortalServer() As String
            Get
                Return CStr(Me("PortalServer"))
            End Get
            Set(value As String)
                Me("PortalServer") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://app.ppkportal.example/app")>
        Public Property PortalAppUrl() As String
            Get
                Return CStr(Me("PortalAppUrl"))
            End Get
            Set(value As String)
                Me("PortalAppUrl") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://rinex-api.alldayrtk.com.au")>
        Public Property AllDayRtkApi() As String
            Get
                Return CStr(Me("AllDayRtkApi"))
            End Get
            Set(value As String)
                Me("AllDayRtkApi") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("ftp://ftp.vrs-service.example/VRS/")>
        Public Property VrsFtpUrl() As String
            Get
                Return CStr(Me("VrsFtpUrl"))
            End Get
            Set(value As String)
                Me("VrsFtpUrl") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://downloads.example/geoids/")>
        Public Property GeoidUrl() As String
            Get
                Return CStr(Me("GeoidUrl"))
            End Get
            Set(value As String)
                Me("GeoidUrl") = value
            End Set
        End Property
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("https://downloads.example/brdc/{yyyy}/{ddd}/BRDC00IGS_R_{yyyy}{ddd}0000_01D_MN.rnx.gz")>
        Public Property EphemerisUrl() As String
            Get
                Return CStr(Me("EphemerisUrl"))
            End Get
            Set(value As String)
                Me("EphemerisUrl") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.PhotoPPK.My.MySettings
            Get
                Return Global.PhotoPPK.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
