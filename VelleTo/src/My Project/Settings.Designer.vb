Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The library's settings (VelleTo.dll.config, section applicationSettings). The database
    ''' passwords and the certificate key are settings, empty unless the store sets them.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Address of the PDV's wsPDV web service.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/wsPDV/wsPDV.asmx"),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl)>
        Public ReadOnly Property VelleTo_wsPDV_wsPDV() As String
            Get
                Return CType(Me("VelleTo_wsPDV_wsPDV"), String)
            End Get
        End Property

        ''' <summary>Password of the till's SQLite files (cfe.db3, plu.db3); empty for plain files.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property SenhaBancoPDV() As String
            Get
                Return CType(Me("SenhaBancoPDV"), String)
            End Get
        End Property

        ''' <summary>Key that decrypts the company's certificate password (empresa.cert_pass).</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property ChaveCertificado() As String
            Get
                Return CType(Me("ChaveCertificado"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.VelleTo.My.MySettings
            Get
                Return Global.VelleTo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
