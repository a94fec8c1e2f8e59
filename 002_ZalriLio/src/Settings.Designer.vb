'------------------------------------------------------------------------------
' The program's settings (Settings.settings): the web-service addresses of its proxies, read from
' the applicationSettings of ZalriLio.exe.config. The defaults point at the stand-in servers on
' 127.0.0.1 (stubs/PAC); no default names an outside host.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:18460/advanswsdl")>
        Public ReadOnly Property ZalriLio_mx_advans_lab33_advanswsdl() As String
            Get
                Return CType(Me("ZalriLio_mx_advans_lab33_advanswsdl"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:18460/advans-cfdi-cancelacion")>
        Public ReadOnly Property ZalriLio_ws40AdvansCancelarCFDI_advans_cfdi_cancelacion() As String
            Get
                Return CType(Me("ZalriLio_ws40AdvansCancelarCFDI_advans_cfdi_cancelacion"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:18460/ConsultaCFDIService.svc")>
        Public ReadOnly Property ZalriLio_wsSAT_CFDI_ConsultaCFDIService() As String
            Get
                Return CType(Me("ZalriLio_wsSAT_CFDI_ConsultaCFDIService"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ZalriLio.My.MySettings
            Get
                Return Global.ZalriLio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
