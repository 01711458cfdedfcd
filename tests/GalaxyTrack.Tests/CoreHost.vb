Imports System.ServiceModel
Imports System.ServiceModel.Configuration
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
    Private SharedSubscriber As IGalaxyTrackHostService
    Private ReadOnly Relay As New EventRelay

    Private Sub EnsureStarted()
        SyncLock Stations
            If DataAddress IsNot Nothing Then Return
            StandIn.Reset(Stations)
            Core.StartStationManager()
            DataAddress = "http://127.0.0.1:" & StandIn.FreePort() & "/GalaxyTrackData"
            Dim dataHost As New ServiceHost(GetType(GalaxyTrackData))
            dataHost.AddServiceEndpoint(GetType(IGalaxyTrackData), New BasicHttpBinding(), DataAddress)
            dataHost.Open()
            ' At the address of the UI's client endpoint in the tests' App.config.
            Dim hostAddress As String = CType(System.Configuration.ConfigurationManager.GetSection("system.serviceModel/client"), ClientSection).Endpoints(0).Address.ToString()
            Dim hostServiceHost As New ServiceHost(GetType(GalaxyTrackHostService))
            hostServiceHost.AddServiceEndpoint(GetType(IGalaxyTrackHostService), New NetTcpBinding(SecurityMode.None), hostAddress)
            hostServiceHost.Open()
            ClearAmbientTransaction()
            ' Opened before any other session comes and goes (see NewSession).
            SharedSubscriber = NewSession(Relay)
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
        ' A connection for each call: Mono's HTTP client, in the same process as the service, now and
        ' then fails on a kept-alive connection.
        Dim binding As New Channels.CustomBinding(New BasicHttpBinding())
        binding.Elements.Find(Of Channels.HttpTransportBindingElement)().KeepAliveEnabled = False
        Return New ChannelFactory(Of IGalaxyTrackData)(binding, New EndpointAddress(DataAddress)).CreateChannel()
    End Function

    ''' <summary>
    ''' The host service's subscriber, its events recorded by Events. The tests share one session.
    ''' </summary>
    Friend Function Subscriber(ByVal Events As EventRecorder) As IGalaxyTrackHostService
        EnsureStarted()
        ' Events that earlier calls caused may still be on their way: they go to no test.
        Relay.Current = Nothing
        Threading.Thread.Sleep(500)
        Relay.Current = Events
        Return SharedSubscriber
    End Function

    ''' <summary>
    ''' A subscriber with a session of its own, through the UI's client endpoint. Mono's net.tcp listener,
    ''' in the same process as its clients, now and then loses a new session after others have come and
    ''' gone, and the client then waits without end: the wait is bounded by the endpoint's open timeout
    ''' and the attempt is made again, as the UI does.
    ''' </summary>
    Friend Function NewSession(ByVal Callback As IGalaxyTrackHostServiceEvents) As IGalaxyTrackHostService
        For attempt As Integer = 1 To 3
            Dim factory As New DuplexChannelFactory(Of IGalaxyTrackHostService)(New InstanceContext(Callback), "GalaxyTrackHostService")
            Dim client As IGalaxyTrackHostService = factory.CreateChannel()
            Dim subscriber As New Threading.Thread(AddressOf client.Subscribe) With {.IsBackground = True}
            subscriber.Start()
            Dim answered As Boolean = subscriber.Join(factory.Endpoint.Binding.OpenTimeout)
            ClearAmbientTransaction()
            If answered Then Return client
            factory.Abort()
        Next
        Throw New TimeoutException("The host service did not answer.")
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

''' <summary>
''' Hands the shared session's events to the recorder of the test that runs.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False)>
Public Class EventRelay
    Implements IGalaxyTrackHostServiceEvents

    Public Property Current As EventRecorder

    Public Sub StationChanged(ByVal EventType As StationEventType, ByVal Station As StationInfo) Implements IGalaxyTrackHostServiceEvents.StationChanged
        If Current IsNot Nothing Then Current.StationChanged(EventType, Station)
    End Sub
End Class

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
