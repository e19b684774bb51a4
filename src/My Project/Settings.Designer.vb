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

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("DarkSteelBlue")>
        Public Property UiTheme() As String
            Get
                Return CType(Me("UiTheme"), String)
            End Get
            Set
                Me("UiTheme") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property HotKey() As String
            Get
                Return CType(Me("HotKey"), String)
            End Get
            Set
                Me("HotKey") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CallPWCkhBoxState() As Boolean
            Get
                Return CType(Me("CallPWCkhBoxState"), Boolean)
            End Get
            Set
                Me("CallPWCkhBoxState") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property MyList() As Global.System.Collections.Specialized.StringCollection
            Get
                Return CType(Me("MyList"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("MyList") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property UpdateNeverAskAgain() As Boolean
            Get
                Return CType(Me("UpdateNeverAskAgain"), Boolean)
            End Get
            Set
                Me("UpdateNeverAskAgain") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0001-01-01")>
        Public Property UpdateSnoozeUntil() As Date
            Get
                Return CType(Me("UpdateSnoozeUntil"), Date)
            End Get
            Set
                Me("UpdateSnoozeUntil") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://vendor.example/brineria/version.json")>
        Public Property VersionUrl() As String
            Get
                Return CType(Me("VersionUrl"), String)
            End Get
            Set
                Me("VersionUrl") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://vendor.example/api/errorreport")>
        Public Property ApiUrl() As String
            Get
                Return CType(Me("ApiUrl"), String)
            End Get
            Set
                Me("ApiUrl") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ApiKeyEncoded() As String
            Get
                Return CType(Me("ApiKeyEncoded"), String)
            End Get
            Set
                Me("ApiKeyEncoded") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.BrineRia.My.MySettings
            Get
                Return Global.BrineRia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
