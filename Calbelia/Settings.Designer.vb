Option Strict On
Option Explicit On

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Public NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property UserName() As String
        Get
            Return CType(Me("UserName"), String)
        End Get
        Set(ByVal value As String)
            Me("UserName") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property Password() As String
        Get
            Return CType(Me("Password"), String)
        End Get
        Set(ByVal value As String)
            Me("Password") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property AutoLogon() As Boolean
        Get
            Return CType(Me("AutoLogon"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("AutoLogon") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property SavePassword() As Boolean
        Get
            Return CType(Me("SavePassword"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("SavePassword") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property RememberUsername() As Boolean
        Get
            Return CType(Me("RememberUsername"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("RememberUsername") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property SmtpServer() As String
        Get
            Return CType(Me("SmtpServer"), String)
        End Get
        Set(ByVal value As String)
            Me("SmtpServer") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property SmtpPort() As Integer
        Get
            Return CType(Me("SmtpPort"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("SmtpPort") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property SmtpSSL() As Boolean
        Get
            Return CType(Me("SmtpSSL"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("SmtpSSL") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property SmtpAuth() As Boolean
        Get
            Return CType(Me("SmtpAuth"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("SmtpAuth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property PopServer() As String
        Get
            Return CType(Me("PopServer"), String)
        End Get
        Set(ByVal value As String)
            Me("PopServer") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property PopPort() As Integer
        Get
            Return CType(Me("PopPort"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("PopPort") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property PopSSL() As Boolean
        Get
            Return CType(Me("PopSSL"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("PopSSL") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property PopAuth() As Boolean
        Get
            Return CType(Me("PopAuth"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("PopAuth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property DiffCredentials() As Boolean
        Get
            Return CType(Me("DiffCredentials"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("DiffCredentials") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property DiffUserName() As String
        Get
            Return CType(Me("DiffUserName"), String)
        End Get
        Set(ByVal value As String)
            Me("DiffUserName") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property DiffPassword() As String
        Get
            Return CType(Me("DiffPassword"), String)
        End Get
        Set(ByVal value As String)
            Me("DiffPassword") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property DLFolder() As String
        Get
            Return CType(Me("DLFolder"), String)
        End Get
        Set(ByVal value As String)
            Me("DLFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property AutoOpenFolder() As Boolean
        Get
            Return CType(Me("AutoOpenFolder"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("AutoOpenFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property INTERVALBETWEENINCOMINGMESSAGECHECK() As Integer
        Get
            Return CType(Me("INTERVALBETWEENINCOMINGMESSAGECHECK"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("INTERVALBETWEENINCOMINGMESSAGECHECK") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("60")> _
    Public Property INTERVALBETWEENPROCESSSAMEBLOCKREQUEST() As Integer
        Get
            Return CType(Me("INTERVALBETWEENPROCESSSAMEBLOCKREQUEST"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("INTERVALBETWEENPROCESSSAMEBLOCKREQUEST") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("500")> _
    Public Property MAILSTORAGESIZE() As Integer
        Get
            Return CType(Me("MAILSTORAGESIZE"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MAILSTORAGESIZE") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property StartOnWindowsStartup() As Boolean
        Get
            Return CType(Me("StartOnWindowsStartup"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("StartOnWindowsStartup") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("RC1 (build 1604)")> _
    Public Property CurrentVersion() As String
        Get
            Return CType(Me("CurrentVersion"), String)
        End Get
        Set(ByVal value As String)
            Me("CurrentVersion") = value
        End Set
    End Property
End Class

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.Calbelia.MySettings
            Get
                Return Global.Calbelia.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
