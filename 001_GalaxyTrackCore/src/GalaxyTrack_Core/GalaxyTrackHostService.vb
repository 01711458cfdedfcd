' Hosts the station-tracking service and relays station changes from Core to every subscribed
' client callback. One service instance is used, and a shared list holds the callback channels of
' subscribed sessions. The shared constructor hooks Core.StationChanged, so each change fans out
' to the list under its lock. Channels whose delivery fails are collected during that pass and
' removed afterwards. A session is matched by its SessionId rather than by channel identity, so a
' session is listed at most once.
Imports System.ServiceModel
Imports GalaxyTrackHostLibrary
Imports AppSupport

Namespace GalaxyTrack_Core
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class GalaxyTrackHostService
    Implements IGalaxyTrackHostService

    ''' <summary>
    ''' Callback channels of subscribed sessions; it is also the lock object for every read or
    ''' change of the list.
    ''' </summary>
    Private Shared subscribers As List(Of IGalaxyTrackHostServiceEvents) = New List(Of IGalaxyTrackHostServiceEvents)
    Private Shared failedSubscribers As List(Of IGalaxyTrackHostServiceEvents) = New List(Of IGalaxyTrackHostServiceEvents)

    Shared Sub New()
        ' Runs once, before the class is first used, so the handler is registered a single time
        ' and every change reaches the shared list.
        AddHandler Core.StationChanged, AddressOf StationChanged
    End Sub

    Public Function GetVersion() As String Implements IGalaxyTrackHostService.GetVersion
        Return BuildInfo.VersionText
    End Function

    Public Sub SetLogLevel(ByVal Level As Integer) Implements IGalaxyTrackHostService.SetLogLevel
        ' Only levels 0 to 4 are cast to a logger level; anything else just logs a warning and
        ' leaves the level unchanged.
        If 0 <= Level AndAlso 4 >= Level Then
            CoreLogger.GetLogger()
            CoreLogger.SetLogLevel(CoreLogger.CreateLogLevel(CType(Level, RenleTro.Logger.LogLevel), "SetLogLevel", "GalaxyTrack Core"))
            CoreLogger.Write(RenleTro.Logger.LogLevel.Info, "Trace log level: {0}", Level.ToString())
        Else
            CoreLogger.Write(RenleTro.Logger.LogLevel.Warning, "Invalid log level: {0}", Level.ToString())
        End If
    End Sub
    Public Sub Subscribe() Implements IGalaxyTrackHostService.Subscribe
        CoreLogger.Write(RenleTro.Logger.LogLevel.Info, "Adding subscriber: {0}", OperationContext.Current.SessionId)
        ' The session's duplex callback channel is what gets stored, so events reach this client
        ' later without it calling in.
        SubscribeToEventsCallback(OperationContext.Current.GetCallbackChannel(Of IGalaxyTrackHostServiceEvents))
    End Sub
    Public Sub Unsubscribe() Implements IGalaxyTrackHostService.Unsubscribe
        CoreLogger.Write(RenleTro.Logger.LogLevel.Info, "Unsubscribing subscriber: {0}", OperationContext.Current.SessionId)
        UnsubscribeFromEventsCallback(OperationContext.Current.GetCallbackChannel(Of IGalaxyTrackHostServiceEvents))
    End Sub

    Public Function GetAllStations() As List(Of GalaxyTrackHostLibrary.StationInfo) Implements IGalaxyTrackHostService.GetAllStations
        Return Core.GetAllStations()
    End Function

    Public Function UpdateStationList() As Boolean Implements IGalaxyTrackHostService.UpdateStationList
        Return Core.UpdateStationList()
    End Function

    Private Shared Sub StationChanged(ByVal EventType As StationEventType, ByVal Station As StationInfo)


        Dim unhandledSubscribers As List(Of IGalaxyTrackHostServiceEvents) = New List(Of IGalaxyTrackHostServiceEvents)


        SyncLock subscribers
            ' Each delivery happens under the lock, so subscriptions cannot change the list
            ' mid-loop.
            For Each subscriber As IGalaxyTrackHostServiceEvents In subscribers
                Try
                    subscriber.StationChanged(EventType, Station)
                Catch ex As Exception When TypeOf ex Is System.ServiceModel.CommunicationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is TimeoutException
                    Dim msg As String = String.Format("Failed trying to update subscriber.  Adding channel to failedlist.  Reason: {0}:{1}", ex.GetType(), ex.StackTrace)
                    CoreLogger.Write(RenleTro.Logger.LogLevel.Normal, msg)
                    unhandledSubscribers.Add(subscriber)
                End Try
            Next
        End SyncLock

        ' Removal happens after the loop, since removing from the list while For Each walks it
        ' would throw.
        UnsubscribeFailedCallbacks(unhandledSubscribers)
    End Sub

    ''' <summary>
    ''' The parameter hides the shared field of the same name, so Clear empties the caller's list.
    ''' </summary>
    Private Shared Sub UnsubscribeFailedCallbacks(ByVal failedSubscribers As List(Of IGalaxyTrackHostServiceEvents))
        If failedSubscribers.Count > 0 Then
            For Each failedSubscriber As IGalaxyTrackHostServiceEvents In failedSubscribers
                Try
                    UnsubscribeFromEventsCallback(failedSubscriber)
                Catch ex As Exception
                End Try
            Next
            failedSubscribers.Clear()
        End If
    End Sub

    Private Sub SubscribeToEventsCallback(ByVal subscriber As IGalaxyTrackHostServiceEvents)
        ' Holding the lock makes the duplicate check and the add one step, so two calls from one
        ' session cannot both add.
        SyncLock subscribers
            ' A Nothing channel is skipped, and so is a session already subscribed.
            If Not subscriber Is Nothing AndAlso IndexOfSession(subscriber) < 0 Then
                subscribers.Add(subscriber)
            End If
        End SyncLock
    End Sub

    Private Shared Sub UnsubscribeFromEventsCallback(ByVal subscriber As IGalaxyTrackHostServiceEvents)
        SyncLock subscribers
            Try
                Dim index As Integer = IndexOfSession(subscriber)
                ' FindIndex yields -1 when no entry has that session, which makes a repeated
                ' unsubscribe a no-op.
                If index >= 0 Then subscribers.RemoveAt(index)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Under Mono each call hands out a new proxy of the session's callback channel, and a proxy's
    ''' Equals is false even for itself, so an entry is found by its session.
    ''' </summary>
    Private Shared Function IndexOfSession(ByVal subscriber As IGalaxyTrackHostServiceEvents) As Integer
        Dim sessionId As String = CType(subscriber, IContextChannel).SessionId
        ' The cast needs the channel to implement IContextChannel; otherwise it throws, which the
        ' unsubscribe path swallows.
        Return subscribers.FindIndex(Function(s) CType(s, IContextChannel).SessionId = sessionId)
    End Function

End Class
End Namespace
