Imports System.Runtime.Serialization
Imports RenleTro.GalaxyTrack.Toter

Namespace GalaxyTrackHostLibrary
''' <summary>
''' A configured station: its name, description, IP address and optional alias. A failed lookup is
''' returned as a StationMaster that carries an error code and text instead of a station.
''' </summary>
<DataContract>
Public Class StationMaster
    <DataMember> Public Property Name As String
    <DataMember> Public Property Description As String
    <DataMember> Public Property IPAddress As String
    <DataMember> Public Property StationAlias As String
    <DataMember> Public Property ErrCode As ErrorCode = ErrorCode.NoError
    <DataMember> Public Property ErrMsg As String

    Public ReadOnly Property HasError As Boolean
        Get
            Return ErrCode <> ErrorCode.NoError
        End Get
    End Property

    Public Shared Function ErrorBuilder(ByVal Code As ErrorCode, ByVal Message As String) As StationMaster
        Return New StationMaster With {.ErrCode = Code, .ErrMsg = Message}
    End Function

    ''' <summary>
    ''' True when both hold the same configuration (Nothing and "" count as the same text).
    ''' </summary>
    Public Shared Function AreEqual(ByVal a As StationMaster, ByVal b As StationMaster) As Boolean
        Return a.Name = b.Name AndAlso a.Description = b.Description AndAlso
               a.IPAddress = b.IPAddress AndAlso a.StationAlias = b.StationAlias
    End Function
End Class

''' <summary>
''' A station row as the Core's DBManager reads and writes it.
''' </summary>
Public Class StationConfig
    Public Property Name As String
    Public Property Description As String
    Public Property StationType As String
    Public Property StationAlias As String
End Class
End Namespace
