Imports System.ServiceModel
Imports GalaxyTrack_Core
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Toter

''' <summary>
''' The Core as its service joins it (station manager, station data service, host service), hosted
''' once in the test process on free loopback ports, against the stand-in SQL Server.
''' </summary>
Friend Module CoreHost
    Friend Const Stations As String = "[GalaxyTrack.Stations]" & vbLf & "Name|Description|IPAddress|Alias" & vbLf &
                                      "Line1|Assembly line 1|127.0.0.1|" & vbLf & "Dock2|Shipping dock 2|10.1.1.2|D2"
    Private DataAddress As String
    Private HostAddress As String

    Private Sub EnsureStarted()
        SyncLock Stations
            If DataAddress IsNot Nothing Then Return
            StandIn.Reset(Stations)
            Core.StartStationManager()
            DataAddress = "http://127.0.0.1:" & StandIn.FreePort() & "/GalaxyTrackData"
            Dim dataHost As New ServiceHost(GetType(GalaxyTrackData))
            dataHost.AddServiceEndpoint(GetType(IGalaxyTrackData), New BasicHttpBinding(), DataAddress)
            dataHost.Open()
            HostAddress = "net.tcp://127.0.0.1:" & StandIn.FreePort() & "/HostService"
            Dim hostServiceHost As New ServiceHost(GetType(GalaxyTrackHostService))
            hostServiceHost.AddServiceEndpoint(GetType(IGalaxyTrackHostService), New NetTcpBinding(SecurityMode.None), HostAddress)
            hostServiceHost.Open()
            ClearAmbientTransaction()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads the rows given (the example stations when none), makes the Core reload its station list,
    ''' and waits until it holds the same stations.
    ''' </summary>
    Friend Sub ResetStations(Optional ByVal Data As String = Stations)
        EnsureStarted()
        StandIn.Reset(Data)
        Dim names As String = String.Join(",", StandIn.Rows("Stations").Select(Function(r) CStr(r("Name"))).OrderBy(Function(n) n))
        Core.UpdateStationList()
        WaitUntil(Function() String.Join(",", Core.GetAllStations().Select(Function(s) s.StnMaster.Name).OrderBy(Function(n) n)) = names)
    End Sub

    Friend Sub WaitUntil(ByVal Condition As Func(Of Boolean), Optional ByVal TimeoutMs As Integer = 10000)
        Dim deadline As Date = Date.Now.AddMilliseconds(TimeoutMs)
        While Not Condition()
            If Date.Now > deadline Then Throw New TimeoutException("Condition not met in time.")
            Threading.Thread.Sleep(25)
        End While
    End Sub

    ''' <summary>
    ''' A reader station calling from 127.0.0.1.
    ''' </summary>
    Friend Function Station() As IGalaxyTrackData
        EnsureStarted()
        Return New ChannelFactory(Of IGalaxyTrackData)(New BasicHttpBinding(), New EndpointAddress(DataAddress)).CreateChannel()
    End Function

    ''' <summary>
    ''' A subscriber of the host service that records the station events it gets.
    ''' </summary>
    Friend Function Subscriber(ByVal Events As EventRecorder) As IGalaxyTrackHostService
        EnsureStarted()
        Dim client As IGalaxyTrackHostService = New DuplexChannelFactory(Of IGalaxyTrackHostService)(New InstanceContext(Events), New NetTcpBinding(SecurityMode.None), New EndpointAddress(HostAddress)).CreateChannel()
        client.Subscribe()
        ClearAmbientTransaction()
        Return client
    End Function

    ''' <summary>
    ''' Mono's net.tcp channels leave an ambient transaction on the thread that opens them, which
    ''' SqlClient would then try to enlist that thread's later connections in.
    ''' </summary>
    Private Sub ClearAmbientTransaction()
        Transactions.Transaction.Current = Nothing
    End Sub

    Friend Function Stn(ByVal Name As String) As StationInfo
        Return Core.GetAllStations().Single(Function(s) s.StnMaster.Name = Name)
    End Function
End Module

<CallbackBehavior(UseSynchronizationContext:=False)>
Public Class EventRecorder
    Implements IGalaxyTrackHostServiceEvents

    Private ReadOnly Received As New Concurrent.BlockingCollection(Of KeyValuePair(Of StationEventType, StationInfo))

    Public Sub StationChanged(ByVal EventType As StationEventType, ByVal Station As StationInfo) Implements IGalaxyTrackHostServiceEvents.StationChanged
        Received.Add(New KeyValuePair(Of StationEventType, StationInfo)(EventType, Station))
    End Sub

    ''' <summary>
    ''' The next event of that type for that station, skipping others; fails after 10 s.
    ''' </summary>
    Public Function WaitFor(ByVal EventType As StationEventType, ByVal Name As String) As StationInfo
        Dim e As KeyValuePair(Of StationEventType, StationInfo)
        While Received.TryTake(e, 10000)
            If e.Key = EventType AndAlso e.Value.StnMaster.Name = Name Then Return e.Value
        End While
        Throw New TimeoutException(String.Format("No {0} event for {1}.", EventType, Name))
    End Function

    ''' <summary>
    ''' The types of the events received within the next half second.
    ''' </summary>
    Public Function Drain() As List(Of StationEventType)
        Dim types As New List(Of StationEventType)
        Dim e As KeyValuePair(Of StationEventType, StationInfo)
        While Received.TryTake(e, 500)
            types.Add(e.Key)
        End While
        Return types
    End Function
End Class
