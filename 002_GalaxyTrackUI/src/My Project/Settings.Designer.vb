Namespace My
''' <summary>
''' The user settings in Settings.settings (My.Settings).
''' </summary>
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default] As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
    Public Property SettingsUpgraded As Boolean
        Get
            Return CType(Me("SettingsUpgraded"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("SettingsUpgraded") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
    Public Property StationViewOrder As String
        Get
            Return CType(Me("StationViewOrder"), String)
        End Get
        Set(ByVal value As String)
            Me("StationViewOrder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0, 0, 0, 0")>
    Public Property Bounds As Global.System.Drawing.Rectangle
        Get
            Return CType(Me("Bounds"), Global.System.Drawing.Rectangle)
        End Get
        Set(ByVal value As Global.System.Drawing.Rectangle)
            Me("Bounds") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Normal")>
    Public Property WindowState As Global.System.Windows.Forms.FormWindowState
        Get
            Return CType(Me("WindowState"), Global.System.Windows.Forms.FormWindowState)
        End Get
        Set(ByVal value As Global.System.Windows.Forms.FormWindowState)
            Me("WindowState") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
    Public Property KeepWindowOnTop As Boolean
        Get
            Return CType(Me("KeepWindowOnTop"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("KeepWindowOnTop") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
    Public Property MinimizeToSysTray As Boolean
        Get
            Return CType(Me("MinimizeToSysTray"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("MinimizeToSysTray") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Data Source=.\SQLExpress;Initial Catalog=GalaxyTrack;Integrated Security=True")>
    Public Property GalaxyTrackSqlConnectionString As String
        Get
            Return CType(Me("GalaxyTrackSqlConnectionString"), String)
        End Get
        Set(ByVal value As String)
            Me("GalaxyTrackSqlConnectionString") = value
        End Set
    End Property
End Class

Friend Module MySettingsProperty
    Friend ReadOnly Property Settings As Global.My.MySettings
        Get
            Return Global.My.MySettings.Default
        End Get
    End Property
End Module
End Namespace
