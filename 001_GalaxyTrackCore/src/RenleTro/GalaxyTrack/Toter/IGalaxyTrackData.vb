Imports System.ServiceModel

Namespace RenleTro.GalaxyTrack.Toter
''' <summary>
''' The service that reader stations call. Every reply carries an ErrorCode and a message.
''' </summary>
<ServiceContract>
Public Interface IGalaxyTrackData
    ''' <summary>
    ''' IsDuplicate is ByRef, so the answer comes back through that parameter alongside the reply's
    ''' error code.
    ''' </summary>
    <OperationContract> Function IsSerialNumberDuplicate(ByVal CustomerNbr As String, ByVal SerialNumber As String, ByRef IsDuplicate As Boolean) As StationReply
    <OperationContract> Function GetSalesData(ByVal ShopOrder As String) As SalesDataReply
    <OperationContract> Function GetVersion() As String
    ''' <summary>
    ''' The four values match the StationStatus constructor that marks a reporting station on line.
    ''' </summary>
    <OperationContract> Function SetStationStatus(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply
    ''' <summary>
    ''' Carries a whole StationStatus, including IsOnLine as the caller set it.
    ''' </summary>
    <OperationContract> Function SetStationStatus_v2(ByVal Status As StationStatus) As StationReply
    <OperationContract> Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply
    <OperationContract> Function StationLogOn() As StationReply
    <OperationContract> Function StationLogOff() As StationReply
End Interface

''' <summary>
''' NoError is the first member, so it has value 0 and is what an unset ErrorCode holds.
''' StationMaster.HasError is True for any other member.
''' </summary>
Public Enum ErrorCode
    NoError
    DontKnow
    NoDatabaseConnection
    TooManyObservations
    ShopOrderNotFound
    InvalidSNRange
    DBTranRollBack
    NotImplemented
    ReaderNotConfigured
End Enum
End Namespace
