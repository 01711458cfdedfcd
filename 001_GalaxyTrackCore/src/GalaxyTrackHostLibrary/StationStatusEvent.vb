Imports RenleTro.GalaxyTrack.Toter

Namespace GalaxyTrackHostLibrary
''' <summary>
''' What changed between a station's old and new status, worked out when the event is created.
''' </summary>
Public Class StationStatusEvent
    Public Property StnConfig As StationMaster
    Public Property NewStatus As StationStatus
    ''' <summary>
    ''' Only these four fields are compared. A report that changes just UpTime sets no flag, so
    ''' IsChanged is False.
    ''' </summary>
    Public Property IsOnLineChanged As Boolean
    Public Property IsEnabledChanged As Boolean
    Public Property IsRunningChanged As Boolean
    Public Property ReaderOnLineChanged As Boolean

    Public ReadOnly Property IsChanged As Boolean
        Get
            Return IsOnLineChanged OrElse IsEnabledChanged OrElse IsRunningChanged OrElse ReaderOnLineChanged
        End Get
    End Property

    ''' <summary>
    ''' OldStatus and NewStatus must both be set. Only NewStatus is kept, by reference. Example: old
    ''' on line and running, new on line and not running, gives IsRunningChanged True, the other
    ''' flags False, and IsChanged True.
    ''' </summary>
    Public Shared Function CreateStationStatusEvent(ByVal StnConfig As StationMaster, ByVal OldStatus As StationStatus, ByVal NewStatus As StationStatus) As StationStatusEvent
        Return New StationStatusEvent With {
            .StnConfig = StnConfig,
            .NewStatus = NewStatus,
            .IsOnLineChanged = OldStatus.IsOnLine <> NewStatus.IsOnLine,
            .IsEnabledChanged = OldStatus.IsEnabled <> NewStatus.IsEnabled,
            .IsRunningChanged = OldStatus.IsRunning <> NewStatus.IsRunning,
            .ReaderOnLineChanged = OldStatus.ReaderIsOnline <> NewStatus.ReaderIsOnline}
    End Function
End Class
End Namespace
