' Stand-in for an RFID reader station (a device this project does not rebuild): calls one
' IGalaxyTrackData operation of the GalaxyTrack Core from its command line and prints the reply.
Imports System.ServiceModel
Imports RenleTro.GalaxyTrack.Toter

Namespace StationStandIn
Module Program
    Private Const Usage As String =
"StationStandIn <address> <command> [arguments]
  logon | logoff | version
  status <uptime minutes> <enabled> <running> <reader online>      (SetStationStatus)
  status2 <uptime minutes> <enabled> <running> <reader online>     (SetStationStatus_v2)
  tag <tag number> [<shop order> <lot> <customer>]                 (LogTagObservation)
  serialtag <tag number> <serial> <shop order> <lot> <customer>
  extserialtag <tag number> <serial> <order1> <shop order> <lot> <customer>
  duplicate <customer> <serial>                                    (IsSerialNumberDuplicate)
  sales <shop order>                                               (GetSalesData)"

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine(Usage)
            Return 2
        End If
        Dim factory As New ChannelFactory(Of IGalaxyTrackData)(New BasicHttpBinding(), New EndpointAddress(args(0)))
        Dim station As IGalaxyTrackData = factory.CreateChannel()
        Dim a() As String = args.Skip(2).ToArray()
        Dim reply As StationReply
        Select Case args(1).ToLowerInvariant()
            Case "logon"
                reply = station.StationLogOn()
            Case "logoff"
                reply = station.StationLogOff()
            Case "version"
                Console.WriteLine("Version: " & station.GetVersion())
                Return 0
            Case "status"
                reply = station.SetStationStatus(TimeSpan.FromMinutes(CDbl(a(0))), CBool(a(1)), CBool(a(2)), CBool(a(3)))
            Case "status2"
                reply = station.SetStationStatus_v2(New StationStatus(TimeSpan.FromMinutes(CDbl(a(0))), CBool(a(1)), CBool(a(2)), CBool(a(3))))
            Case "tag"
                reply = station.LogTagObservation(NewObservation(a(0), a.ElementAtOrDefault(1), a.ElementAtOrDefault(2), a.ElementAtOrDefault(3)))
            Case "serialtag"
                Dim obs As TagObservation = NewObservation(a(0), a(2), a(3), a(4))
                obs.SerialTag = New SerialTag With {.SerialNumber = CInt(a(1)), .OrderNumber = a(2), .LotNumber = CInt(a(3)), .CustomerNumber = a(4)}
                reply = station.LogTagObservation(obs)
            Case "extserialtag"
                Dim obs As TagObservation = NewObservation(a(0), a(3), a(4), a(5))
                obs.ExtendedSerialTag = New ExtendedSerialTag With {.SerialNumber = CInt(a(1)), .OrderNumber1 = CInt(a(2)), .OrderNumber2 = a(3), .LotNumber = CInt(a(4)), .CustomerNumber = a(5)}
                reply = station.LogTagObservation(obs)
            Case "duplicate"
                Dim isDuplicate As Boolean
                reply = station.IsSerialNumberDuplicate(a(0), a(1), isDuplicate)
                Console.WriteLine("IsDuplicate: " & isDuplicate)
            Case "sales"
                Dim sales As SalesDataReply = station.GetSalesData(a(0))
                Console.WriteLine("CustomerNumber: {0}{5}SalesOrder: {1}{5}Prefix: {2}{5}BeginSN: {3}{5}EndSN: {4}",
                                  sales.CustomerNumber, sales.SalesOrder, sales.Prefix, sales.BeginSN, sales.EndSN, Environment.NewLine)
                reply = sales
            Case Else
                Console.WriteLine(Usage)
                Return 2
        End Select
        Console.WriteLine("ErrCode: {0}{3}ErrMsg: {1}{3}CurrentTime: {2}", reply.ErrCode, reply.ErrMsg, reply.CurrentTime, Environment.NewLine)
        Return If(reply.ErrCode = ErrorCode.NoError, 0, 1)
    End Function

    Private Function NewObservation(ByVal TagNumber As String, ByVal OrderNumber As String, ByVal LotNumber As String, ByVal CustomerNumber As String) As TagObservation
        Return New TagObservation With {.Timestamp = Date.Now, .TagRead = Date.Now, .TagNumber = TagNumber, .Code1 = TagNumber,
                                        .ReaderId = 1, .Antenna = 1, .OrderNumber = OrderNumber, .LotNumber = LotNumber, .CustomerNumber = CustomerNumber}
    End Function
End Module
End Namespace
