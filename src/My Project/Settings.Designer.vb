'------------------------------------------------------------------------------
' Settings of modEntities (Settings.settings): the server, the database and the SSL mode that the
' session reads and the setup dialog saves, and the server and database of the call records (ClsAsterisk).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"),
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
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property DbDomain() As String
            Get
                Return CType(Me("DbDomain"), String)
            End Get
            Set
                Me("DbDomain") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("erp")>
        Public Property Db() As String
            Get
                Return CType(Me("Db"), String)
            End Get
            Set
                Me("Db") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("None")>
        Public Property SSlMode() As String
            Get
                Return CType(Me("SSlMode"), String)
            End Get
            Set
                Me("SSlMode") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property AsteriskIp() As String
            Get
                Return CType(Me("AsteriskIp"), String)
            End Get
            Set
                Me("AsteriskIp") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("asteriskcdrdb")>
        Public Property CdrDb() As String
            Get
                Return CType(Me("CdrDb"), String)
            End Get
            Set
                Me("CdrDb") = Value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.modEntities.My.MySettings
            Get
                Return Global.modEntities.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
