Imports System.ServiceModel

Namespace GalaxyTrackHostLibrary
''' <summary>
''' The kinds of station change passed through StationChangedDelegate and sent to each subscribed UI
''' by the StationChanged callback.
''' </summary>
Public Enum StationEventType
    Added
    Updated
    UpdateComplete
    Removed
    ReadStatusChanged
    LocalConnectionChanged
End Enum

''' <summary>
''' Core raises its StationChanged event with this signature, and CoreUICallbackHandler raises its
''' own with it on the UI side, so both ends see the same event type and station.
''' </summary>
Public Delegate Sub StationChangedDelegate(ByVal EventType As StationEventType, ByVal Station As StationInfo)

''' <summary>
''' The Core's host service for the UI. Subscribers get every station change through the callback
''' contract.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IGalaxyTrackHostServiceEvents), SessionMode:=SessionMode.Required)>
Public Interface IGalaxyTrackHostService
    ''' <summary>
    ''' Besides reporting the version, the UI calls this every check interval as a liveness probe. A
    ''' failing call is how it notices the Core has gone away.
    ''' </summary>
    <OperationContract> Function GetVersion() As String
    <OperationContract> Sub SetLogLevel(ByVal Level As Integer)
    ''' <summary>
    ''' SessionMode.Required ties each subscriber's callback channel to its session. The UI calls
    ''' Subscribe right after creating a channel, and Unsubscribe once before dropping it on
    ''' shutdown.
    ''' </summary>
    <OperationContract> Sub Subscribe()
    <OperationContract> Sub Unsubscribe()
    <OperationContract> Function GetAllStations() As List(Of StationInfo)
    ''' <summary>
    ''' On the UI side the wrapper also returns False when not connected or when the call throws.
    ''' </summary>
    <OperationContract> Function UpdateStationList() As Boolean
End Interface

Public Interface IGalaxyTrackHostServiceEvents
    ''' <summary>
    ''' One-way: the Core does not wait for the UI to handle the event, and nothing comes back.
    ''' </summary>
    <OperationContract(IsOneWay:=True)> Sub StationChanged(ByVal EventType As StationEventType, ByVal Station As StationInfo)
End Interface

Public Class DatabaseStatus
    Public Property Name As String
    Public Property IsOpen As Boolean
    Public Property ErrMsg As String

    Public Sub New(ByVal Name As String, ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        Me.Name = Name
        Me.IsOpen = IsOpen
        Me.ErrMsg = ErrMsg
    End Sub
End Class

Public Delegate Sub DatabaseStateChangedDelegate(ByVal Status As DatabaseStatus)

Public Module NetworkHelperMethods
    ''' <summary>
    ''' The address itself, or the first IPv4 address a host name resolves to.
    ''' </summary>
    Public Function GetHostIp(ByVal HostOrAddress As String) As Net.IPAddress
        Dim address As Net.IPAddress = Nothing
        ' Any IP literal, IPv4 or IPv6, is returned as it is, without a DNS lookup.
        If Net.IPAddress.TryParse(HostOrAddress, address) Then Return address
        ' First throws InvalidOperationException when the name resolves to no IPv4 address, and a
        ' failed DNS lookup throws from GetHostAddresses.
        Return Net.Dns.GetHostAddresses(HostOrAddress).First(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
    End Function
End Module
End Namespace
