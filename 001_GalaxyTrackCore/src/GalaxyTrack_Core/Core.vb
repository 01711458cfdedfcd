Imports GalaxyTrackHostLibrary

Namespace GalaxyTrack_Core
''' <summary>
''' Holds the process's station manager and hands its station changes on to the host service.
''' </summary>
Public Module Core
    Friend StnManager As StationManager

    Public Event StationChanged As StationChangedDelegate

    Public Sub StartStationManager()
        StnManager = New StationManager
        AddHandler StnManager.StationChanged, AddressOf OnStationChanged
        StnManager.Start()
    End Sub

    Private Sub OnStationChanged(ByVal EventType As StationEventType, ByVal Station As StationInfo)
        RaiseEvent StationChanged(EventType, Station)
    End Sub

    ''' <summary>
    ''' Asks the station manager to reload the station list from the database.
    ''' </summary>
    Public Function UpdateStationList() As Boolean
        If StnManager Is Nothing Then Return False
        StnManager.UpdateStationList()
        Return True
    End Function

    Public Function GetAllStations() As List(Of StationInfo)
        If StnManager Is Nothing Then Return New List(Of StationInfo)
        Return StnManager.GetStationList()
    End Function
End Module
End Namespace
