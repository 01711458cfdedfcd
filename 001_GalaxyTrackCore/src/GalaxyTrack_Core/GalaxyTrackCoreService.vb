Imports System.ServiceModel
Imports System.ServiceProcess
Imports RenleTro.Logger
Imports RenleTro.Threading

Namespace GalaxyTrack_Core
''' <summary>
''' The "GalaxyTrack Core" Windows service: starts the station and purge managers and opens the
''' station data service and the host service on the endpoints in App.config.
''' </summary>
Public Class GalaxyTrackCoreService
    Inherits ServiceBase

    Private mPurgeManager As DatabasePurgeManager
    Private mDataHost As ServiceHost
    Private mHostServiceHost As ServiceHost

    ''' <summary>
    ''' Also printed in the start and stop log lines.
    ''' </summary>
    Public Sub New()
        ServiceName = "GalaxyTrack Core"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New GalaxyTrackCoreService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Logger.Log(LogLevel.Info, "{0} {1} Starting, database {2}.", ServiceName, BuildInfo.VersionText, App.Configuration.SQLDataSource)
        ' The station manager starts before any host opens. Otherwise early host calls would find
        ' no StnManager, so GetAllStations would return an empty list and UpdateStationList False.
        Core.StartStationManager()
        mPurgeManager = New DatabasePurgeManager
        mPurgeManager.Start()
        ' ServiceHost(Type) takes its endpoints from App.config, matched by the service type. Open
        ' throws when they are invalid, which fails OnStart.
        mDataHost = New ServiceHost(GetType(GalaxyTrackData))
        mDataHost.Open()
        mHostServiceHost = New ServiceHost(GetType(GalaxyTrackHostService))
        mHostServiceHost.Open()
    End Sub

    Protected Overrides Sub OnStop()
        ' Abort drops connected clients at once instead of waiting for their calls to finish.
        ' Hosts stop before the threads, so no new call reaches a stopping manager. The Nothing
        ' check covers a host that OnStart never created.
        For Each host As ServiceHost In {mDataHost, mHostServiceHost}
            If host IsNot Nothing Then host.Abort()
        Next
        ' ShutdownThreads skips Nothing managers, signals all of them first, then waits up to 5000
        ' ms for each thread in turn.
        ThreadManager.ShutdownThreads(5000, Core.StnManager, mPurgeManager)
        Logger.Log(LogLevel.Info, "{0} Stopped.", ServiceName)
    End Sub
End Class
End Namespace
