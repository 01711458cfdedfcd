' Holds the UI station's settings (window placement, view order, Core endpoint name, SQL login
' details and the Options connection strings) and stores them through the Westwind
' AppConfiguration base. The constructor first fills every property from the constants, then calls
' Initialize, which loads the stored values over those defaults. OnCreateDefaultProvider tells the
' base class which file and section to use: a file named after the executable, in the shared data
' folder. Any property missing from that file keeps its default.
Imports System.Configuration, Westwind.Utilities.Configuration
Imports System.IO
Imports System.ServiceProcess
Imports RenleTro
Namespace GalaxyTrack_UI
Public Class StationConfiguration
    Inherits AppConfiguration

#Region "Default Values"
    Const DEFAULT_APPLICATIONNAME As String = "GalaxyTrackUI"
    Const DEFAULT_STATIONVIEWORDER As String = ""
    Const DEFAULT_SETTINGSUPGRADED As Boolean = False
    Const DEFAULT_COREENDPOINTNAME As String = "GalaxyTrackHostService"

    Private ReadOnly DEFAULT_BOUNDS As Drawing.Rectangle = New Drawing.Rectangle(16, 20, 24, 28)
    Const DEFAULT_WINDOWSTATE As System.Windows.Forms.FormWindowState = System.Windows.Forms.FormWindowState.Normal
    Const DEFAULT_KEEPWINDOWONTOP As Boolean = False
    Const DEFAULT_MINIMIZETOSYSTRAY As Boolean = False

    Const DEFAULT_SQLDATASOURCE As String = ".\SQLExpress"
    Const DEFAULT_SQLINITIALCATALOG As String = "GalaxyTrack"
    Const DEFAULT_SQLINTEGRATEDSECURITY As Boolean = True
    Const DEFAULT_SQLUSER As String = ""
    Const DEFAULT_SQLPASSWORD As String = ""
    ''' <summary>
    ''' One shared default serves all four Options connection strings.
    ''' </summary>
    Const DEFAULT_OPTIONSCONNSTR As String = ""
#End Region

#Region "Editable Values"

    ''' <summary>
    ''' Set once the values from the earlier My.Settings have been copied in.
    ''' </summary>
    Public Property SettingsUpgraded As Boolean

    ''' <summary>
    ''' The name of the client endpoint in App.config that reaches the Core's host service.
    ''' </summary>
    Public Property CoreEndpointName As String

    Public Property StationViewOrder As String

    Public Property Bounds As System.Drawing.Rectangle

    Public Property WindowState As System.Windows.Forms.FormWindowState

    Public Property KeepWindowOnTop As Boolean

    Public Property MinimizeToSysTray As Boolean

    Public Property SQLDataSource As String

    Public Property SQLInitialCatalog As String

    Public Property SQLIntegratedSecurity As Boolean

    Public Property SQLUser As String

    Public Property SQLPassword As String

    ''' <summary>
    ''' The four connection strings of the Options dialog's Database page.
    ''' </summary>
    Public Property CabineTRACKDbConnStr As String

    Public Property RFIDExportDbConnStr As String

    Public Property SnapshotSrcConnStr As String

    Public Property SnapshotDstConnStr As String

#End Region

#Region "Get/Set"



#End Region

#Region "Methods"

    Public Sub New()
        ' SetDefaults must run before Initialize. In the reverse order the defaults would
        ' overwrite the values just read from the file.
        Me.SetDefaults()
        Me.Initialize()
    End Sub
    ''' <summary>
    ''' Assigns the properties in memory only and writes nothing to the file itself. Callers can use
    ''' it to reset the settings before saving.
    ''' </summary>
    Public Sub SetDefaults()
        Me.SettingsUpgraded = DEFAULT_SETTINGSUPGRADED
        Me.CoreEndpointName = DEFAULT_COREENDPOINTNAME
        Me.StationViewOrder = DEFAULT_STATIONVIEWORDER

        Me.Bounds = DEFAULT_BOUNDS
        Me.WindowState = DEFAULT_WINDOWSTATE
        Me.KeepWindowOnTop = DEFAULT_KEEPWINDOWONTOP
        Me.MinimizeToSysTray = DEFAULT_MINIMIZETOSYSTRAY

        Me.SQLDataSource = DEFAULT_SQLDATASOURCE
        Me.SQLInitialCatalog = DEFAULT_SQLINITIALCATALOG
        Me.SQLIntegratedSecurity = DEFAULT_SQLINTEGRATEDSECURITY
        Me.SQLUser = DEFAULT_SQLUSER
        Me.SQLPassword = DEFAULT_SQLPASSWORD

        Me.CabineTRACKDbConnStr = DEFAULT_OPTIONSCONNSTR
        Me.RFIDExportDbConnStr = DEFAULT_OPTIONSCONNSTR
        Me.SnapshotSrcConnStr = DEFAULT_OPTIONSCONNSTR
        Me.SnapshotDstConnStr = DEFAULT_OPTIONSCONNSTR

    End Sub

    ''' <summary>
    ''' Called by the base class when Initialize has no provider yet. sectionName is passed through
    ''' unchanged as the section the file is read from and written to.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(ByVal sectionName As String, ByVal configData As Object) As IConfigurationProvider
        Dim oProvider As New ConfigurationFileConfigurationProvider(Of StationConfiguration)()

        ' For an executable named GalaxyTrackUI.exe this yields "GalaxyTrackUI". If Location is
        ' empty, as for an assembly loaded from bytes, the constant name is used instead.
        Dim appName As String = System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().Location)
        If System.String.IsNullOrEmpty(appName) Then
            appName = DEFAULT_APPLICATIONNAME
        End If

        ' The settings file is in the data folder, which must exist before it is read or written.
        System.IO.Directory.CreateDirectory(AppSupport.ConnectionStrings.GetDataFolder())
        ' The result is the data folder joined with "GalaxyTrackUI.config". Each executable name
        ' therefore gets its own settings file in that folder.
        oProvider.ConfigurationFile = System.IO.Path.Combine(AppSupport.ConnectionStrings.GetDataFolder(), appName & ".config")
        oProvider.ConfigurationSection = sectionName
        oProvider.EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"

        Return oProvider

    End Function


#End Region
End Class
End Namespace
