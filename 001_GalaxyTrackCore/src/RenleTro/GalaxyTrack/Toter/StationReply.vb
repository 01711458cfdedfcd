Imports System.Runtime.Serialization
Imports GalaxyTrackHostLibrary

Namespace RenleTro.GalaxyTrack.Toter
''' <summary>
''' KnownType lets a SalesDataReply be serialized where a StationReply is declared.
''' </summary>
<DataContract, KnownType(GetType(SalesDataReply))>
Public Class StationReply
    <DataMember> Public Property ErrCode As ErrorCode
    <DataMember> Public Property ErrMsg As String
    ''' <summary>
    ''' The constructors do not set this, so it stays at its default unless the caller assigns it.
    ''' </summary>
    <DataMember> Public Property CurrentTime As Date

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal Message As String)
        Me.ErrCode = ErrCode
        Me.ErrMsg = Message
    End Sub

    ''' <summary>
    ''' A reply that carries the station lookup's error code and text.
    ''' </summary>
    Public Shared Function CopyFromCoreMessage(ByVal StnMaster As StationMaster) As StationReply
        ' Copies only the code and the text. For a successful lookup the reply is NoError with
        ' whatever ErrMsg the StationMaster held, Nothing by default.
        Return New StationReply(StnMaster.ErrCode, StnMaster.ErrMsg)
    End Function
End Class

<DataContract>
Public Class SalesDataReply
    Inherits StationReply

    <DataMember> Public Property CustomerNumber As String
    <DataMember> Public Property SalesOrder As String
    <DataMember> Public Property BeginSN As String
    <DataMember> Public Property EndSN As String
    <DataMember> Public Property Prefix As String

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal Message As String)
        MyBase.New(ErrCode, Message)
    End Sub

    ''' <summary>
    ''' Shadows, not Overrides: the static type of the call decides which runs. This one returns a
    ''' SalesDataReply whose sales fields are all Nothing, so a sales lookup can return an error in
    ''' its own reply type.
    ''' </summary>
    Public Shared Shadows Function CopyFromCoreMessage(ByVal StnMaster As StationMaster) As SalesDataReply
        Return New SalesDataReply(StnMaster.ErrCode, StnMaster.ErrMsg)
    End Function
End Class
End Namespace
