Namespace GalaxyTrack_Core
''' <summary>
''' Settings object whose public properties are read from and saved to the configuration file by the
''' Westwind AppConfiguration base class.
''' </summary>
Public Class AppConfig
    Inherits Westwind.Utilities.Configuration.AppConfiguration

#Region "Default Settings"
    'Default Values
    Private Const CApplicationName As String = "GalaxyTrackCore"
    Private Const CSettingsUpgraded As Boolean = False
    Private Const CVerboseLoggingEnabled As Boolean = False 'Advanced
    Private Const CEventLogPurgeDays As Integer = 180
    Private Const CTagObservationLogPurgeDays As Integer = 0
    Private Const CSQLDataSource As String = ".\SQLExpress"
    Private Const CSQLInitialCatalog As String = "GalaxyTrack"
    ''' <summary>
    ''' With integrated security on by default, SQLUser and SQLPassword are not used when the
    ''' connection string is built.
    ''' </summary>
    Private Const CSQLIntegratedSecurity As Boolean = True
    Private Const CSQLUser As String = ""
    Private Const CSQLPassword As String = "PASSWORD_PLACEHOLDER"
    Private Const CToterDataSource As String = "dbserver.example"
    Private Const CToterInitialCatalog As String = "06501"
    ''' <summary>
    ''' The same applies here: ToterUser and ToterPassword are ignored while this stays True.
    ''' </summary>
    Private Const CToterIntegratedSecurity As Boolean = True
    Private Const CToterUser As String = "sampleuser"
    Private Const CToterPassword As String = "PASSWORD_PLACEHOLDER"
#End Region

#Region "System Settings"
    ''' <summary>
    ''' Was the datafile found at startup
    ''' </summary>
    ''' <remarks>Internal Use Only. Not a user specified setting</remarks>
    Public Property SettingsUpgraded As Boolean
    ''' <summary>
    ''' If enabled, Writes ALL transactions of a session to the log
    ''' </summary>
    ''' <remarks>Used Internally Not in DataModule</remarks>
    Public Property VerboseLoggingEnabled As Boolean
    ''' <remarks>Not In DataModule.. Internal use only</remarks>
    Public Property EventLogPurgeDays As Integer
    ''' <remarks>Not In DataModule.. Internal Use Only</remarks>
    Public Property TagObservationLogPurgeDays As Integer
#End Region

#Region "SQL Settings"
    ''' <remarks>Internal Use Only, Not in DataModule. Use Get Properties instead</remarks>
    Public Property SQLDataSource As String
    ''' <remarks>Not In DataModule. Use Get Properties</remarks>
    Public Property SQLInitialCatalog As String
    ''' <remarks>Not In DataModule. Use Get Properties</remarks>
    Public Property SQLIntegratedSecurity As Boolean
    ''' <remarks>Not In DataModule. Use Get Properties</remarks>
    Public Property SQLUser As String
    ''' <remarks>Not In DataModule. Use Get properties</remarks>
    Public Property SQLPassword As String
#End Region

#Region "Toter SQL Settings"
    ''' <remarks>Internal Use Only, Not in DataModule. Use Get Properties instead</remarks>
    Public Property ToterDataSource As String
    ''' <remarks>Not In DataModule. Use Get Properties</remarks>
    Public Property ToterInitialCatalog As String
    ''' <remarks>Not In DataModule. Use Get Properties</remarks>
    Public Property ToterIntegratedSecurity As Boolean
    ''' <remarks>Not In DataModule. Use Get Properties</remarks>
    Public Property ToterUser As String
    ''' <remarks>Not In DataModule. Use Get properties</remarks>
    Public Property ToterPassword As String
#End Region

    ''' <summary>
    ''' Sets all settings to their default values
    ''' </summary>
    Public Sub SetDefaults()
        ' Every property must be listed here. A property left out keeps its previous value instead
        ' of its default.
        SettingsUpgraded = CSettingsUpgraded
        VerboseLoggingEnabled = CVerboseLoggingEnabled
        EventLogPurgeDays = CEventLogPurgeDays
        TagObservationLogPurgeDays = CTagObservationLogPurgeDays
        SQLDataSource = CSQLDataSource
        SQLInitialCatalog = CSQLInitialCatalog
        SQLIntegratedSecurity = CSQLIntegratedSecurity
        SQLUser = CSQLUser
        SQLPassword = CSQLPassword
        ToterDataSource = CToterDataSource
        ToterInitialCatalog = CToterInitialCatalog
        ToterIntegratedSecurity = CToterIntegratedSecurity
        ToterUser = CToterUser
        ToterPassword = CToterPassword
    End Sub

    ''' <summary>
    ''' The base class calls this to get the provider that loads and saves the settings.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As Westwind.Utilities.Configuration.IConfigurationProvider
        ' The settings file lives in this folder, so it must exist before the provider reads or
        ' writes it. CreateDirectory also creates the missing company and product parent folders.
        If Not IO.Directory.Exists(AppSupport.AppDataPath.GetDataFolder()) Then
            IO.Directory.CreateDirectory(AppSupport.AppDataPath.GetDataFolder())
        End If
        ' The type argument tells the provider to serialize this class.
        Dim _config As New Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)
        'Specify a sectionName - this would be a top level key in the configuration file
        _config.ConfigurationSection = sectionName

        'Optionally specify a different configuration file location
        'By default the configuration class name is used
        _config.ConfigurationFile = IO.Path.Combine(AppSupport.AppDataPath.GetDataFolder(), My.Resources.ConfigFile)

        ' Values written to the file are encrypted with this key. Changing it leaves values
        ' already stored unreadable.
        _config.EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"
        ' These are property names, so renaming a listed property also means updating this list.
        _config.PropertiesToEncrypt = "SQLPassword,ToterPassword"
        Return _config

    End Function
End Class
End Namespace
