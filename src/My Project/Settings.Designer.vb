' The project's application settings (Settings.settings): four connection-string templates, one
' for each name NameConecta returns, and Dralefen, the text Decrypt takes as its IV. A calling
' program overrides them in its .config file (see README.md).
Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("data source=SERVER;initial catalog=BDD;user id=m6;password=PLACEHOLDER=")>
        Public ReadOnly Property MERCURIO() As String
            Get
                Return CType(Me("MERCURIO"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("data source=SERVER;initial catalog=BDD;user id=m6;password=PLACEHOLDER=")>
        Public ReadOnly Property ARIEL() As String
            Get
                Return CType(Me("ARIEL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("data source=SERVER;initial catalog=BDD;user id=m6;password=PLACEHOLDER=")>
        Public ReadOnly Property VALTAVIK() As String
            Get
                Return CType(Me("VALTAVIK"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("data source=SERVER;initial catalog=BDD;user id=m6;password=PLACEHOLDER=")>
        Public ReadOnly Property Elvitor() As String
            Get
                Return CType(Me("Elvitor"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("INIT-VEC")>
        Public ReadOnly Property Dralefen() As String
            Get
                Return CType(Me("Dralefen"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.Dralefen.Datos.My.MySettings
            Get
                Return Global.Dralefen.Datos.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
