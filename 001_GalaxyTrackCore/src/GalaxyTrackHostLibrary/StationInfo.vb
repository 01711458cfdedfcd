Imports System.Runtime.Serialization
Imports RenleTro.GalaxyTrack.Toter

Namespace GalaxyTrackHostLibrary
''' <summary>
''' A station as the Core tracks it: its configuration, its last reported status and the time it
''' was last heard from. Sent to the UI over the host service.
''' </summary>
<DataContract>
Public Class StationInfo
    <DataMember> Public Property StnMaster As StationMaster
    <DataMember> Public Property StnStatus As StationStatus = New StationStatus
    <DataMember> Public Property LastTxTime As Date

    Public Sub New(ByVal StnMaster As StationMaster)
        Me.StnMaster = StnMaster
    End Sub

    Public ReadOnly Property IsOnLine As Boolean
        Get
            Return StnStatus IsNot Nothing AndAlso StnStatus.IsOnLine
        End Get
    End Property

    Public ReadOnly Property IPAddress As String
        Get
            Return StnMaster.IPAddress
        End Get
    End Property

    ''' <summary>
    ''' The station was heard from: the idle check counts from now.
    ''' </summary>
    Public Sub OnStationEvent(ByVal EventText As String)
        LastTxTime = Date.Now
        RenleTro.Logger.Logger.Log(RenleTro.Logger.LogLevel.Debug, "{0}: {1}", StnMaster.Name, EventText)
    End Sub

    Public Sub ConnectionOpened()
        OnStationEvent("Log On")
    End Sub

    Public Sub ConnectionClosed()
        OnStationEvent("Log Off")
    End Sub
End Class
End Namespace
