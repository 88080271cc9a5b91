Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1433")>
        Public Property Porta() As String
            Get
                Return CType(Me("Porta"), String)
            End Get
            Set
                Me("Porta") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01")>
        Public Property DataUltimaAtualizacao() As Date
            Get
                Return CType(Me("DataUltimaAtualizacao"), Date)
            End Get
            Set
                Me("DataUltimaAtualizacao") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01")>
        Public Property dataUltimaIntegracaoMobile() As Date
            Get
                Return CType(Me("dataUltimaIntegracaoMobile"), Date)
            End Get
            Set
                Me("dataUltimaIntegracaoMobile") = Value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8090/NFeAutorizacao4")>
        Public ReadOnly Property nServerApp_NfeAutorizacao4_NFeAutorizacao4() As String
            Get
                Return CType(Me("nServerApp_NfeAutorizacao4_NFeAutorizacao4"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8090/NFeRetAutorizacao4")>
        Public ReadOnly Property nServerApp_NfeRetAutorizacao4_NFeRetAutorizacao4() As String
            Get
                Return CType(Me("nServerApp_NfeRetAutorizacao4_NFeRetAutorizacao4"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.nServerApp.My.MySettings
            Get
                Return Global.nServerApp.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
