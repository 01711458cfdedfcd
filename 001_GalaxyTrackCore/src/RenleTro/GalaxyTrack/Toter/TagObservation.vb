Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.Toter
''' <summary>
''' One tag read by a station, optionally with the serial number details decoded from the tag.
''' </summary>
<DataContract>
Public Class TagObservation
    <DataMember> Public Property RecordId As Long
    ''' <summary>
    ''' ToString prints this time; TagRead is a separate date that ToString leaves out.
    ''' </summary>
    <DataMember> Public Property Timestamp As Date
    ''' <summary>
    ''' ToString prints ReaderId, not this name, after "Reader=".
    ''' </summary>
    <DataMember> Public Property ReaderName As String
    <DataMember> Public Property StationName As String
    <DataMember> Public Property ReaderId As Integer
    <DataMember> Public Property Antenna As Integer
    <DataMember> Public Property Rssi As Integer
    ''' <summary>
    ''' A plain Integer, not the ErrorCode enum used in replies.
    ''' </summary>
    <DataMember> Public Property ErrorCode As Integer
    <DataMember> Public Property Code1 As String
    <DataMember> Public Property TagNumber As String
    <DataMember> Public Property TagRead As Date
    <DataMember> Public Property OrderNumber As String
    <DataMember> Public Property LotNumber As String
    <DataMember> Public Property CustomerNumber As String
    ''' <summary>
    ''' SerialTag and ExtendedSerialTag may each be Nothing, and ToString uses neither.
    ''' </summary>
    <DataMember> Public Property SerialTag As SerialTag
    <DataMember> Public Property ExtendedSerialTag As ExtendedSerialTag

    ''' <summary>
    ''' RecordId, ReaderName, Rssi, ErrorCode, TagRead and the serial details are left out. The line
    ''' ends with a newline, so entries can be appended back to back, for example "2024-01-05
    ''' 08:30:00 Station=A Reader=2 Antenna=1 Tag=… ".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0:yyyy-MM-dd HH:mm:ss} Station={1} Reader={2} Antenna={3} Tag={4} Code1={5} Order={6} Lot={7} Customer={8}{9}",
                             Timestamp, StationName, ReaderId, Antenna, TagNumber, Code1, OrderNumber, LotNumber, CustomerNumber, Environment.NewLine)
    End Function
End Class

<DataContract>
Public Class SerialTag
    ''' <summary>
    ''' SerialNumber and LotNumber are Integers here, while TagObservation holds LotNumber as text.
    ''' </summary>
    <DataMember> Public Property SerialNumber As Integer
    <DataMember> Public Property OrderNumber As String
    <DataMember> Public Property LotNumber As Integer
    <DataMember> Public Property CustomerNumber As String
End Class

<DataContract>
Public Class ExtendedSerialTag
    <DataMember> Public Property SerialNumber As Integer
    ''' <summary>
    ''' Splits the order number into a numeric part and a text part, where SerialTag holds it as one
    ''' string.
    ''' </summary>
    <DataMember> Public Property OrderNumber1 As Integer
    <DataMember> Public Property OrderNumber2 As String
    <DataMember> Public Property LotNumber As Integer
    <DataMember> Public Property CustomerNumber As String
End Class
End Namespace
