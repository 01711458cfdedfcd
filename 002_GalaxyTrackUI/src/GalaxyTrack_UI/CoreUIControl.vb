Imports System.ServiceModel
Imports GalaxyTrackHostLibrary
Imports RenleTro.Logger

Namespace GalaxyTrack_UI
''' <summary>
''' Keeps the UI subscribed to the Core's host service through the client endpoint of that name in
''' App.config. It checks the connection every few seconds and connects again when the Core has gone
''' away; ConnectionStatusChanged tells each change.
''' </summary>
Public Class CoreUIControl
    Inherits RenleTro.Threading.ThreadManager

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As Object, ByVal isConnected As Boolean)
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    Private Const CheckIntervalMs As Integer = 2000
    Private ReadOnly mEndpointName As String
    Private mFactory As DuplexChannelFactory(Of IGalaxyTrackHostService)
    Private mHost As IGalaxyTrackHostService

    Public Sub New(ByVal EndpointName As String)
        mEndpointName = EndpointName
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Core UI Control"
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        Do
            If mHost Is Nothing Then
                Connect()
            Else
                ' A client does not notice the service going away until its next call fails.
                Try
                    mHost.GetVersion()
                Catch ex As Exception
                    Disconnect()
                End Try
            End If
        Loop Until ShutdownRequested.WaitOne(CheckIntervalMs)

        If mHost IsNot Nothing Then
            Try
                mHost.Unsubscribe()
            Catch ex As Exception
            End Try
            Disconnect()
        End If
    End Sub

    Private Sub Connect()
        Dim factory As DuplexChannelFactory(Of IGalaxyTrackHostService) = Nothing
        Try
            factory = New DuplexChannelFactory(Of IGalaxyTrackHostService)(New InstanceContext(New CoreUICallbackHandler), mEndpointName)
            Dim host As IGalaxyTrackHostService = factory.CreateChannel()
            ' Mono's net.tcp client waits without end for a session that the service has lost (it does
            ' not keep the open timeout), so Subscribe runs on a thread of its own, waited for that long.
            Dim failure As Exception = Nothing
            Dim subscriber As New Threading.Thread(Sub()
                                                       Try
                                                           host.Subscribe()
                                                       Catch ex As Exception
                                                           failure = ex
                                                       End Try
                                                   End Sub) With {.IsBackground = True}
            subscriber.Start()
            If Not subscriber.Join(factory.Endpoint.Binding.OpenTimeout) Then Throw New TimeoutException("The host service did not answer.")
            If failure IsNot Nothing Then Throw failure
            mFactory = factory
            mHost = host
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Debug, "Core host service not reached: {0}", ex.Message)
            If factory IsNot Nothing Then factory.Abort()
            Return
        End Try
        RaiseEvent ConnectionStatusChanged(Me, True)
    End Sub

    ''' <summary>
    ''' Drops the channel. Abort, not Close: closing a duplex channel under Mono waits out its timeout.
    ''' </summary>
    Private Sub Disconnect()
        CType(mHost, ICommunicationObject).Abort()
        mFactory.Abort()
        mHost = Nothing
        mFactory = Nothing
        RaiseEvent ConnectionStatusChanged(Me, False)
    End Sub

    ''' <summary>
    ''' Asks the Core to reload its station list; False when not connected.
    ''' </summary>
    Public Function UpdateStationList() As Boolean
        Dim host As IGalaxyTrackHostService = mHost
        Try
            Return host IsNot Nothing AndAlso host.UpdateStationList()
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Core's stations; empty when not connected.
    ''' </summary>
    Public Function GetAllStations() As List(Of StationInfo)
        Dim host As IGalaxyTrackHostService = mHost
        Try
            If host IsNot Nothing Then Return host.GetAllStations()
        Catch ex As Exception
        End Try
        Return New List(Of StationInfo)
    End Function
End Class

''' <summary>
''' Receives the Core's station changes and raises them to the UI.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False)>
Public Class CoreUICallbackHandler
    Implements IGalaxyTrackHostServiceEvents

    Public Shared Event StationChanged As StationChangedDelegate

    Public Sub OnStationChanged(ByVal EventType As StationEventType, ByVal Station As StationInfo) Implements IGalaxyTrackHostServiceEvents.StationChanged
        RaiseEvent StationChanged(EventType, Station)
    End Sub
End Class
End Namespace
