' Keeps an in-memory list of stations loaded from GalaxyTrackData and reports additions, updates,
' removals and status changes through StationChanged. ThreadMain runs on the manager thread: it
' loads the list, hooks the data-layer events and starts a ten-minute timer, then services two
' manual-reset events, one that reloads and reconciles the list and one that marks quiet stations
' offline. Data-layer handlers find the station by address and update it in place, or set the
' reload event when the station is unknown. Methods that walk or change the list lock on
' mStnInfoList, and most StationChanged events are raised while that lock is held. Shutdown
' unhooks the handlers, disposes the timer and raises Removed for each station.
Imports GalaxyTrackHostLibrary
Imports System.Net

Imports RenleTro.GalaxyTrack.Toter
Imports RenleTro.Logger

Namespace GalaxyTrack_Core
Public Class StationManager
	Inherits RenleTro.Threading.ThreadManager

	Private Const MINIMUM_STATION_INITIALIZATION_TIMEOUT As Integer = 50000
	Private Const STATION_INITIALIZATION_SAFETY_MARGIN As Integer = 45000

	''' <summary>
	''' Raised from the manager thread and from data-layer event threads, usually inside the list
	''' lock, so handlers should not block on this manager.
	''' </summary>
	Public Event StationChanged As StationChangedDelegate

	Protected mShutdownInProgress As Boolean
	''' <summary>
	''' Set once InitManager returns True; ThreadMain keeps retrying initialization until then.
	''' </summary>
	Protected mInitialized As Boolean = False

	Protected mStnInfoList As New List(Of StationInfo)
	''' <summary>
	''' Set by UpdateStationList and by the data handlers when an event names an unknown station.
	''' ThreadMain resets it before reconciling, so a Set that arrives during ResetAllStations
	''' causes another pass.
	''' </summary>
	Protected mUpdateStationList As New Threading.ManualResetEvent(False)
	''' <summary>
	''' Set from the timer thread so the idle check runs on the manager thread.
	''' </summary>
	Protected mCheckForIdleStationsEvent As New Threading.ManualResetEvent(False)

	Protected mCheckForIdleStationsTimer As Timers.Timer

	''' <summary>
	''' Copies the references under the lock so callers can enumerate without holding it; the
	''' StationInfo objects themselves are still shared.
	''' </summary>
	Public Function GetStationList() As List(Of StationInfo)
		Dim RetList As List(Of StationInfo) = New List(Of StationInfo)
		SyncLock (mStnInfoList)
			RetList.AddRange(mStnInfoList)
		End SyncLock
		Return (RetList)
	End Function

	Public Sub UpdateStationList()
		mUpdateStationList.Set()
	End Sub

	Public Overrides ReadOnly Property Name As String
		Get
			Return ("Station Manager")
		End Get
	End Property

	Protected Overrides Sub ThreadMain()
		Dim ShutdownInitiated = False

		' InitializeAllStations returns True on each path shown, including after a logged
		' exception, so this loop normally runs once. Each retry waits 25 ms for shutdown.
		While mInitialized = False And ShutdownInitiated = False
			mInitialized = InitManager()

			If mInitialized = False Then
				If MyBase.ShutdownRequested.WaitOne(25, False) = True Then
					ShutdownInitiated = True
				End If
			End If
		End While

		Dim HandleArray() As Threading.WaitHandle = {mUpdateStationList, mCheckForIdleStationsEvent, MyBase.ShutdownRequested}
		While ShutdownInitiated = False
			' Events are polled in priority order: reload, then idle check, then shutdown, each
			' with a 25 ms timeout.
			If mUpdateStationList.WaitOne(25, False) = True Then
				mUpdateStationList.Reset()
				ResetAllStations()
			ElseIf mCheckForIdleStationsEvent.WaitOne(25, False) = True Then
				mCheckForIdleStationsEvent.Reset()
				CheckForIdleStations()
			Else
				If MyBase.ShutdownRequested.WaitOne(25, False) = True Then
					ShutdownInitiated = True
					Exit While
				End If
				' WaitAny does not reset manual-reset events, so whichever handle woke it is seen
				' by the polls on the next pass.
				Threading.WaitHandle.WaitAny(HandleArray)
			End If
		End While

		ShutdownManager()
	End Sub

	Protected Function InitManager() As Boolean
		Dim Success As Boolean = False

		Logger.Log(LogLevel.Information, My.MainResources.T635, {})
        If InitializeAllStations() = False Then
            Success = False
        Else
            ' Handlers are hooked only after the list is loaded, so data events raised before this
            ' point are not seen.
            AddHandler GalaxyTrackData.ClientStatusUpdate, AddressOf OnStationStatusUpdate
            AddHandler GalaxyTrackData.ClientTransactionReceived, AddressOf OnStationTransactionReceived
            AddHandler GalaxyTrackData.ClientConnectionChanged, AddressOf OnStationConnectionStatusChange

            ' 1000 * 60 * 10 = 600,000 ms, a ten-minute interval that repeats because AutoReset is
            ' True.
            mCheckForIdleStationsTimer = New Timers.Timer(1000 * 60 * 10)
            mCheckForIdleStationsTimer.AutoReset = True
            mCheckForIdleStationsTimer.Enabled = True

            AddHandler mCheckForIdleStationsTimer.Elapsed, AddressOf OnCheckForIdleStations
            Success = True
        End If

		Return (Success)
	End Function

	Protected Sub ShutdownManager()
		' Handlers are unhooked before the list is emptied so no data event touches a station
		' while it is being removed.
		mShutdownInProgress = True

		RemoveHandler GalaxyTrackData.ClientStatusUpdate, AddressOf OnStationStatusUpdate
		RemoveHandler GalaxyTrackData.ClientTransactionReceived, AddressOf OnStationTransactionReceived
		RemoveHandler GalaxyTrackData.ClientConnectionChanged, AddressOf OnStationConnectionStatusChange
		If mCheckForIdleStationsTimer IsNot Nothing Then mCheckForIdleStationsTimer.Dispose()

		' Only logs each station's name; the connections themselves are not touched here.
		CloseAllStations()
		RemoveAllStations()
		Logger.Log(LogLevel.Information, My.MainResources.T636, {})
	End Sub

	Protected Function InitializeAllStations() As Boolean
		Dim Success As Boolean = False

		Try
			Dim StnMasterList As List(Of StationMaster) = Nothing
			' Its result is not checked. If StnMasterList stays Nothing, Count throws and the
			' Catch below handles it.
			GalaxyTrackData.LoadAllStations(StnMasterList)

			' An empty result still counts as success, leaving the list empty until a reload is
			' signalled.
			If StnMasterList.Count > 0 Then
				mStnInfoList = New List(Of StationInfo)
				SyncLock (mStnInfoList)
					For Each StnMaster As StationMaster In StnMasterList
						Dim StnInfo As StationInfo = New StationInfo(StnMaster)
						mStnInfoList.Add(StnInfo)
						' Added is raised inside the lock for each loaded station.
						RaiseEvent StationChanged(StationEventType.Added, StnInfo)
					Next
				End SyncLock
				Success = True
			Else
				Success = True	'Otherwise the station manager is stuck in initialization mode
			End If
		Catch Ex As Exception
			Logger.Log(LogLevel.EventLogError, My.MainResources.T637, Ex)
			Success = True
		End Try

		Return (Success)
	End Function

	''' <summary>
	''' Reconciles the list with a fresh load in three passes. Example: the list holds A and B, the
	''' load returns B' and C; A is collected and then removed with Removed, B gets Updated if B'
	''' differs and then UpdateComplete, and C is added with Added.
	''' </summary>
	Protected Sub ResetAllStations()
		Try
			SyncLock (mStnInfoList)
				Dim StnMasterList As List(Of StationMaster) = Nothing
				GalaxyTrackData.LoadAllStations(StnMasterList)

				Dim StnArchiveList As List(Of StationInfo) = New List(Of StationInfo)

				For Each StnInfo As StationInfo In mStnInfoList
					Dim ArchiveThisStation As Boolean = True
					For Each StnMaster As StationMaster In StnMasterList
						' Stations are matched only by IPAddress.
						If StnMaster.IPAddress = StnInfo.StnMaster.IPAddress Then
							If StationMaster.AreEqual(StnMaster, StnInfo.StnMaster) = False Then
								' Only these three fields are copied onto the existing StnMaster,
								' so the StationInfo and its status survive the reload.
								StnInfo.StnMaster.Name = StnMaster.Name
								StnInfo.StnMaster.Description = StnMaster.Description
								StnInfo.StnMaster.StationAlias = StnMaster.StationAlias
								RaiseEvent StationChanged(StationEventType.Updated, StnInfo)
							End If
							' UpdateComplete is raised for each matched station whether or not it
							' changed.
							RaiseEvent StationChanged(StationEventType.UpdateComplete, StnInfo)
							ArchiveThisStation = False
							Exit For
						End If
					Next

					If ArchiveThisStation = True Then
						' Removal is deferred because changing mStnInfoList while enumerating it
						' throws.
						StnArchiveList.Add(StnInfo)
					End If
				Next

				For Each StnInfo As StationInfo In StnArchiveList
					mStnInfoList.Remove(StnInfo)
					RaiseEvent StationChanged(StationEventType.Removed, StnInfo)
				Next

				For Each StnMaster As StationMaster In StnMasterList
					Dim AddThisStation As Boolean = True
					' This runs after the removals, so a host already in the list is never added
					' twice. A repeated IPAddress in StnMasterList is added only once.
					For Each StnInfo As StationInfo In mStnInfoList
						If StnMaster.IPAddress = StnInfo.StnMaster.IPAddress Then
							AddThisStation = False
							Exit For
						End If
					Next

					If AddThisStation = True Then
						Dim StnInfoNew As StationInfo = New StationInfo(StnMaster)
						mStnInfoList.Add(StnInfoNew)
						RaiseEvent StationChanged(StationEventType.Added, StnInfoNew)
					End If
				Next
			End SyncLock
		Catch Ex As Exception
			Logger.Log(LogLevel.EventLogError, My.MainResources.T638, Ex)
		End Try
	End Sub

	Protected Sub CloseAllStations()
		Try
			SyncLock (mStnInfoList)
				For Each StnInfo As StationInfo In mStnInfoList
					Logger.Log(LogLevel.Information, My.MainResources.T639, StnInfo.StnMaster.Name)
				Next
			End SyncLock
		Catch Ex As Exception
			Logger.Log(LogLevel.EventLogError, My.MainResources.T640, Ex)
		End Try
	End Sub

	''' <summary>
	''' Remove all the stations from the list, notifying any handlers of the removed event(s).
	''' </summary>
	Protected Sub RemoveAllStations()
		SyncLock (mStnInfoList)
			' Removed is raised before each RemoveAt, so handlers still see the station in the
			' list.
			While mStnInfoList.Count > 0
				RaiseEvent StationChanged(StationEventType.Removed, mStnInfoList(0))
				mStnInfoList.RemoveAt(0)
			End While
		End SyncLock
	End Sub

	Protected Function LookupStationByIPAddress(ByVal IPAdrs As String) As StationInfo
		Dim HostOrAddress As String = IPAdrs
		Try
			Try
				' Resolves the input to an IP string so that both host names and addresses compare
				' against IPAddress.
				IPAdrs = NetworkHelperMethods.GetHostIp(IPAdrs).ToString()
			Catch ex As Exception
				' If resolution fails, IPAddress.None is used and matches only a station
				' configured with that address or with the name given.
				IPAdrs = IPAddress.None.ToString()
			End Try

			' Returning inside SyncLock releases the lock. A station configured by host name is
			' found by that name.
			SyncLock (mStnInfoList)
				For Each Stn In mStnInfoList
					If Stn.StnMaster.IPAddress = IPAdrs OrElse Stn.StnMaster.IPAddress = HostOrAddress Then
						Return (Stn)
					End If
				Next
			End SyncLock
		Catch Ex As Exception
			Logger.Log(LogLevel.EventLogError, My.MainResources.T642, Ex)
		End Try
		' Returned when nothing matches or when the lookup throws.
		Return (Nothing)
	End Function

	Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)

		If StnStatusEvent Is Nothing = False Then
			Try
				' The station is found again from the event's config address.
				Dim StnInfo As StationInfo = Me.LookupStationByIPAddress(StnStatusEvent.StnConfig.IPAddress)

				If StnInfo Is Nothing = False Then
					StnInfo.StnStatus = StnStatusEvent.NewStatus


					LogStationStatusEvent(StnStatusEvent)

					' One ReadStatusChanged is raised even when several of these flags changed
					' together.
					If StnStatusEvent.IsEnabledChanged Or StnStatusEvent.IsRunningChanged Or StnStatusEvent.ReaderOnLineChanged Then
						RaiseEvent StationChanged(StationEventType.ReadStatusChanged, StnInfo)
					End If

					If StnStatusEvent.IsOnLineChanged Then
						RaiseEvent StationChanged(StationEventType.LocalConnectionChanged, StnInfo)
					End If
				End If
			Catch Ex As Exception
				Logger.Log(LogLevel.EventLogError, My.MainResources.T641, Ex)
			End Try

		End If
	End Sub

	''' <summary>
	''' Marks online stations offline when their last transaction is at least 15 minutes old.
	''' Example: a station's last transaction was 16 minutes ago, so LastTxTime &lt;= TimeAgo and it
	''' is reported offline. With the ten-minute timer, a station goes offline roughly 15 to 25
	''' minutes after its last transaction.
	''' </summary>
	Protected Sub CheckForIdleStations()
		Try
			Dim TimeAgo As Date = Date.Now.AddMinutes(-15)

			SyncLock (mStnInfoList)
				For Each Stn As StationInfo In mStnInfoList
					If Stn.IsOnLine = True Then
						If Stn.LastTxTime <= TimeAgo Then
							' A copy of the current status with IsOnLine cleared goes through the
							' normal update path, so it is logged and raises
							' LocalConnectionChanged. The nested lock taken by
							' LookupStationByIPAddress is on the same thread and succeeds because
							' Monitor locks are reentrant.
							Dim StnStatus As StationStatus = New StationStatus
							StnStatus.Set(Stn.StnStatus)
							StnStatus.IsOnLine = False

							OnStationStatusUpdate(Stn, StnStatus)
						End If
					End If
				Next
			End SyncLock
		Catch Ex As Exception
			Logger.Log(LogLevel.EventLogError, My.MainResources.T638, Ex)
		End Try
	End Sub

#Region "Event Generateing Routines"

	''' <summary>
	''' Writes one log entry per changed flag, choosing the on or off message from the new value.
	''' </summary>
	Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
		Dim LogMsg As String

		If StnStatusEvent.IsOnLineChanged = True Then
			If StnStatusEvent.NewStatus.IsOnLine = True Then
				LogMsg = String.Format(My.MainResources.T2, StnStatusEvent.StnConfig.Name)
			Else
				LogMsg = String.Format(My.MainResources.T5, StnStatusEvent.StnConfig.Name)
			End If
			Logger.Log(LogLevel.Information, LogMsg)
		End If

		If StnStatusEvent.IsEnabledChanged = True Then
			If StnStatusEvent.NewStatus.IsEnabled = True Then
				LogMsg = String.Format(My.MainResources.T8, StnStatusEvent.StnConfig.Name)
			Else
				LogMsg = String.Format(My.MainResources.T11, StnStatusEvent.StnConfig.Name)
			End If
			Logger.Log(LogLevel.Information, LogMsg)
		End If

		If StnStatusEvent.IsRunningChanged = True Then
			If StnStatusEvent.NewStatus.IsRunning = True Then
				LogMsg = String.Format(My.MainResources.T14, StnStatusEvent.StnConfig.Name)
			Else
				LogMsg = String.Format(My.MainResources.T17, StnStatusEvent.StnConfig.Name)
			End If
			Logger.Log(LogLevel.Information, LogMsg)
		End If

		If StnStatusEvent.ReaderOnLineChanged = True Then
			If StnStatusEvent.NewStatus.ReaderIsOnline = True Then
				LogMsg = String.Format(My.MainResources.T20, StnStatusEvent.StnConfig.Name)
			Else
				LogMsg = String.Format(My.MainResources.T23, StnStatusEvent.StnConfig.Name)
			End If
			Logger.Log(LogLevel.Information, LogMsg)
		End If
	End Sub

	Protected Sub OnStationStatusUpdate(ByVal StnInfo As StationInfo, ByVal NewStnStatus As StationStatus)
		If NewStnStatus Is Nothing = False Then
			' The event is built before Set so it compares the old status with the new one; after
			' Set the difference would be gone.
			Dim StnStatusEvent As StationStatusEvent = StationStatusEvent.CreateStationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)

			StnInfo.StnStatus.Set(NewStnStatus)

			If StnStatusEvent.IsChanged Then
				OnStationStatusEvent(StnStatusEvent)
			End If
		End If
	End Sub

#End Region
#Region "GalaxyTrackData Event Handlers"
	''' <summary>
	''' Data-layer handler; overload resolution picks this one for a StationMaster argument. The
	''' incoming StnMaster replaces the stored one before the status is applied.
	''' </summary>
	Private Sub OnStationStatusUpdate(ByVal StnMaster As StationMaster, ByVal NewStnStatus As StationStatus)
		Dim StnInfo As StationInfo = LookupStationByIPAddress(StnMaster.IPAddress)

		If IsNothing(StnInfo) = False Then
			StnInfo.StnMaster = StnMaster
			' Passes a config-changed notice to the StationInfo on every status update.
			StnInfo.OnStationEvent(CoreResources.RTS_Core_StationConfigChanged)
			OnStationStatusUpdate(StnInfo, NewStnStatus)
		Else
			' An event for an unknown station triggers a full reload on the manager thread.
			mUpdateStationList.Set()
		End If
	End Sub
	Private Sub OnStationTransactionReceived(ByVal StnMaster As StationMaster, ByVal TransData As String)
		Dim StnInfo As StationInfo = LookupStationByIPAddress(StnMaster.IPAddress)

		If IsNothing(StnInfo) = False Then
			StnInfo.StnMaster = StnMaster
			' The raw transaction text is handed to the StationInfo.
			StnInfo.OnStationEvent(TransData)
		Else
			mUpdateStationList.Set()
		End If
	End Sub

	''' <summary>
	''' Sets IsOnLine directly without building a status event, so nothing is logged here, and
	''' LocalConnectionChanged is raised even if the value did not change.
	''' </summary>
	Private Sub OnStationConnectionStatusChange(ByVal StnMaster As StationMaster, ByVal IsOnLine As Boolean)
		Dim StnInfo As StationInfo = LookupStationByIPAddress(StnMaster.IPAddress)

		If IsNothing(StnInfo) = False Then
			StnInfo.StnMaster = StnMaster

			If IsOnLine Then
				StnInfo.ConnectionOpened()
				StnInfo.StnStatus.IsOnLine = True
			Else
				StnInfo.ConnectionClosed()
				StnInfo.StnStatus.IsOnLine = False
			End If

			RaiseEvent StationChanged(StationEventType.LocalConnectionChanged, StnInfo)
		Else
			mUpdateStationList.Set()
		End If
	End Sub

	''' <summary>
	''' Signals the station manager thread to check for idle stations.
	''' </summary>
	''' <param name="sender">Not used.</param>
	''' <param name="e">Not used.</param>
	Private Sub OnCheckForIdleStations(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
		' Only signals; the timer thread never touches the list.
		mCheckForIdleStationsEvent.Set()
	End Sub
#End Region

End Class
End Namespace
