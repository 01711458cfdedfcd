Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.Toter
<DataContract>
Public Class StationStatus
    <DataMember> Public Property UpTime As TimeSpan
    <DataMember> Public Property IsOnLine As Boolean
    <DataMember> Public Property IsEnabled As Boolean
    <DataMember> Public Property IsRunning As Boolean
    <DataMember> Public Property ReaderIsOnline As Boolean

    ''' <summary>
    ''' Leaves every flag False and UpTime zero, so a station that has not yet reported counts as
    ''' off line.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' A status reported by a station: a station that reports is on line.
    ''' </summary>
    Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
        Me.UpTime = UpTime
        ' A station that reports is on line, whatever flags it sends.
        Me.IsOnLine = True
        Me.IsEnabled = IsEnabled
        Me.IsRunning = IsRunning
        Me.ReaderIsOnline = ReaderOnLine
    End Sub

    ''' <summary>
    ''' Copies field by field into this instance, so everything holding it sees the new values
    ''' without the reference being replaced. Other must not be Nothing.
    ''' </summary>
    Public Sub [Set](ByVal Other As StationStatus)
        UpTime = Other.UpTime
        IsOnLine = Other.IsOnLine
        IsEnabled = Other.IsEnabled
        IsRunning = Other.IsRunning
        ReaderIsOnline = Other.ReaderIsOnline
    End Sub
End Class
End Namespace
