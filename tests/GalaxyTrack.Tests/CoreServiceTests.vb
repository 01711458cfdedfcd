Imports System.ServiceModel
Imports GalaxyTrack_Core
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Toter

''' <summary>
''' The Core through its services, as reader stations and the UI call them.
''' </summary>
Public Class CoreServiceTests
    ''' <summary>
    ''' Every observation it builds carries a SerialTag with lot number 7, a tag number of "T"
    ''' followed by the serial, and the shop order both on the observation and on the tag. The lot
    ''' number is what the saved-row checks below expect as "7".
    ''' </summary>
    Private Shared Function SerialObservation(ByVal Serial As Integer, ByVal ShopOrder As String, ByVal Customer As String) As TagObservation
        Return New TagObservation With {.Timestamp = Date.Now, .TagRead = Date.Now, .TagNumber = "T" & Serial, .OrderNumber = ShopOrder,
            .SerialTag = New SerialTag With {.SerialNumber = Serial, .OrderNumber = ShopOrder, .LotNumber = 7, .CustomerNumber = Customer}}
    End Function

    ''' <summary>
    ''' Unlike the other tests, this runs the Core's executable as a process of its own under
    ''' mono-service rather than the copy CoreHost hosts in the test process. Its endpoints are
    ''' therefore reached at the addresses from its own config, not at CoreHost's.
    ''' </summary>
    <Fact>
    Public Sub Service_StartsUnderMonoService_OpensBothEndpoints_AndStopsOnTerm()
        ' A fresh directory for each run keeps this run's lock file and config apart from any
        ' other run's.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "gtcore-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In {"GalaxyTrackCore.exe", "Westwind.Utilities.Configuration.dll"}
            IO.File.Copy(IO.Path.Combine(bin, f), IO.Path.Combine(dir, f))
        Next
        ' Two loopback ports are taken, one for the HTTP data endpoint and one for the net.tcp
        ' host endpoint.
        Dim dataPort As Integer = StandIn.FreePort(), hostPort As Integer = StandIn.FreePort()
        ' The copied config is the build's config with the port of each endpoint address swapped
        ' for the ports just taken. Only those two substrings are replaced, so the rest of the
        ' config stays as built.
        IO.File.WriteAllText(IO.Path.Combine(dir, "GalaxyTrackCore.exe.config"),
            IO.File.ReadAllText(IO.Path.Combine(bin, "GalaxyTrackCore.exe.config")).Replace(":8733/", ":" & dataPort & "/").Replace(":8734/", ":" & hostPort & "/"))
        Dim lockFile As String = IO.Path.Combine(dir, "core.lock")
        ' mono-service starts the service in the background, so WaitForExit only waits for the
        ' launcher. The service's process id arrives through the lock file given with -l.
        Process.Start(New ProcessStartInfo("mono-service", String.Format("-l:{0} -d:{1} {1}/GalaxyTrackCore.exe", lockFile, dir)) With {.UseShellExecute = False}).WaitForExit()
        ' Waiting only for the file to exist is not enough: it may exist before the id is written,
        ' and an empty id would make the kill below fail.
        CoreHost.WaitUntil(Function() IO.File.Exists(lockFile) AndAlso IO.File.ReadAllText(lockFile).Trim() <> "", 20000)
        Dim pid As String = IO.File.ReadAllText(lockFile).Trim()
        Try
            ' The data service path here is "/GalaxyTrack/GalaxyTrackData", as the shipped config
            ' gives it, not the path CoreHost uses.
            Dim station As IGalaxyTrackData = New ChannelFactory(Of IGalaxyTrackData)(New BasicHttpBinding(), New EndpointAddress("http://localhost:" & dataPort & "/GalaxyTrack/GalaxyTrackData")).CreateChannel()
            Dim version As String = Nothing
            ' The endpoint may not be listening yet. A CommunicationException counts as "not yet"
            ' and the call is retried every 25 ms for up to 20 s, while any other exception ends
            ' the test.
            CoreHost.WaitUntil(Function()
                                   Try
                                       version = station.GetVersion()
                                   Catch ex As CommunicationException
                                   End Try
                                   Return version IsNot Nothing
                               End Function, 20000)
            Assert.Equal(BuildInfo.VersionText, version)
            ' A duplex channel needs a callback instance even though no events are awaited here;
            ' an EventRecorder serves.
            Dim ui As IGalaxyTrackHostService = New DuplexChannelFactory(Of IGalaxyTrackHostService)(New InstanceContext(New EventRecorder), New NetTcpBinding(SecurityMode.None),
                New EndpointAddress("net.tcp://localhost:" & hostPort & "/GalaxyTrack/HostService")).CreateChannel()
            Assert.Equal(BuildInfo.VersionText, ui.GetVersion())
            ' Abort drops the session at once instead of a graceful close, so nothing on shutdown
            ' waits on it.
            CType(ui, ICommunicationObject).Abort()
        Finally
            ' The service is stopped with SIGTERM in Finally, so a failed assertion does not leave
            ' it running.
            Process.Start("kill", "-TERM " & pid).WaitForExit()
        End Try
        ' Stopping counts only when the lock file is gone and /proc no longer lists the process.
        ' This shows the service handled TERM and exited rather than merely closing its endpoints.
        CoreHost.WaitUntil(Function() Not IO.File.Exists(lockFile) AndAlso Not IO.Directory.Exists("/proc/" & pid), 30000)
    End Sub

    <Fact>
    Public Sub LogOnAndOff_MarkTheCallingStation_AndTellSubscribers()
        CoreHost.ResetStations()
        Dim events As New EventRecorder
        ' Only the recorder matters: events of the shared session go to it from here on, so the
        ' returned client is not kept.
        CoreHost.Subscriber(events)
        Dim station As IGalaxyTrackData = CoreHost.Station()

        Assert.Equal(ErrorCode.NoError, station.StationLogOn().ErrCode)
        Assert.True(events.WaitFor(StationEventType.LocalConnectionChanged, "Line1").IsOnLine)
        Assert.True(CoreHost.Stn("Line1").IsOnLine)

        Assert.Equal(ErrorCode.NoError, station.StationLogOff().ErrCode)
        Assert.False(events.WaitFor(StationEventType.LocalConnectionChanged, "Line1").IsOnLine)
        Assert.False(CoreHost.Stn("Line1").IsOnLine)

        ' A station configured by host name: the station manager finds it by that name.
        CoreHost.ResetStations("[GalaxyTrack.Stations]" & vbLf & "Name|IPAddress" & vbLf & "Local|localhost")
        ' A Visual Basic event keeps its handlers in a private field named after the event with
        ' "Event" appended. Invoking that delegate raises ClientConnectionChanged as the data
        ' service would, for a StationMaster whose address is a host name.
        Dim connectionChanged As [Delegate] = CType(GetType(GalaxyTrackData).GetField("ClientConnectionChangedEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), [Delegate])
        connectionChanged.DynamicInvoke(New StationMaster With {.Name = "Local", .IPAddress = "localhost"}, True)
        Assert.True(events.WaitFor(StationEventType.LocalConnectionChanged, "Local").IsOnLine)
    End Sub

    <Fact>
    Public Sub UnknownAddress_IsReaderNotConfigured_AndDatabaseDown_IsNoDatabaseConnection()
        CoreHost.ResetStations("[GalaxyTrack.Stations]" & vbLf & "Name|IPAddress" & vbLf & "Dock2|10.1.1.2")
        Dim station As IGalaxyTrackData = CoreHost.Station()
        Dim isDuplicate As Boolean
        ' The array literal makes all six calls in order before the loop runs, and every reply
        ' must carry the same code and message. IsSerialNumberDuplicate fills isDuplicate through
        ' its ByRef argument.
        For Each reply As StationReply In {station.StationLogOn(), station.StationLogOff(), station.SetStationStatus(TimeSpan.Zero, True, True, True),
                                           station.LogTagObservation(SerialObservation(5, "SO-1", "C1")), station.IsSerialNumberDuplicate("C1", "5", isDuplicate),
                                           station.GetSalesData("SO-1")}
            Assert.Equal(ErrorCode.ReaderNotConfigured, reply.ErrCode)
            Assert.Equal("No such Reader with IP address '127.0.0.1'.", reply.ErrMsg)
        Next
        ' For an unconfigured reader, the ByRef flag comes back True.
        Assert.True(isDuplicate)
        Assert.Empty(StandIn.Rows("TagObservationLog"))

        ' WithDatabaseDown points the GalaxyTrack data source at a port nothing listens on and
        ' restores it afterwards, even on failure.
        StandIn.WithDatabaseDown(
            Sub()
                Assert.Equal(ErrorCode.NoDatabaseConnection, station.StationLogOn().ErrCode)
                Assert.Equal(ErrorCode.NoDatabaseConnection, station.IsSerialNumberDuplicate("C1", "5", isDuplicate).ErrCode)
            End Sub)
    End Sub

    <Fact>
    Public Sub StationStatus_StoresTheFlags_LogsChanges_AndTellsSubscribers()
        CoreHost.ResetStations()
        Dim station As IGalaxyTrackData = CoreHost.Station()
        ' These two calls put Line1 into a known state: all flags off and off line. They run
        ' before Subscriber, whose half-second pause and relay reset keep their events from this
        ' test's recorder.
        station.SetStationStatus(TimeSpan.Zero, False, False, False)
        station.StationLogOff()
        Dim events As New EventRecorder
        CoreHost.Subscriber(events)

        ' From a station that is off line: the flags are stored and it comes on line.
        Assert.Equal(ErrorCode.NoError, station.SetStationStatus(TimeSpan.FromMinutes(5), True, True, False).ErrCode)
        ' WaitFor skips other events, so this holds whichever of the two events the Core sends
        ' first, but each is awaited only once.
        Dim status As StationStatus = events.WaitFor(StationEventType.ReadStatusChanged, "Line1").StnStatus
        Assert.Equal({True, True, False}, {status.IsEnabled, status.IsRunning, status.ReaderIsOnline})
        Assert.True(events.WaitFor(StationEventType.LocalConnectionChanged, "Line1").IsOnLine)

        ' The same flags again: nothing changed, nothing to tell.
        station.SetStationStatus(TimeSpan.FromMinutes(6), True, True, False)
        ' Drain collects what arrives within half a second; any event at all fails the test.
        Assert.Empty(events.Drain())

        ' SetStationStatus_v2 takes the same values wrapped in one StationStatus.
        Assert.Equal(ErrorCode.NoError, station.SetStationStatus_v2(New StationStatus(TimeSpan.FromMinutes(7), True, False, True)).ErrCode)
        status = events.WaitFor(StationEventType.ReadStatusChanged, "Line1").StnStatus
        Assert.Equal({True, False, True}, {status.IsEnabled, status.IsRunning, status.ReaderIsOnline})
        Assert.Equal({True, False, True}, {CoreHost.Stn("Line1").StnStatus.IsEnabled, CoreHost.Stn("Line1").StnStatus.IsRunning, CoreHost.Stn("Line1").StnStatus.ReaderIsOnline})
        ' The running and reader changes are logged (the log texts are their resource keys).
        Dim log As String = IO.File.ReadAllText(RenleTro.Logger.Logger.LogFile)
        Assert.Contains("T17 Line1", log)
        Assert.Contains("T20 Line1", log)
    End Sub

    <Fact>
    Public Sub TagObservations_AreSavedUnderTheStationsName_PlainSerialAndExtended()
        CoreHost.ResetStations()
        Dim station As IGalaxyTrackData = CoreHost.Station()
        ' StationName says "claimed", but the row must be saved under Line1. The station's name
        ' comes from the calling address, not from the observation.
        Dim plain As New TagObservation With {.Timestamp = Date.Now, .TagRead = Date.Now, .TagNumber = "T1", .StationName = "claimed", .ReaderId = 3, .Antenna = 2,
                                              .Code1 = "K1", .OrderNumber = "SO-1", .LotNumber = "L1", .CustomerNumber = "C1"}
        Assert.Equal(ErrorCode.NoError, station.LogTagObservation(plain).ErrCode)
        Assert.Equal(ErrorCode.NoError, station.LogTagObservation(SerialObservation(1042, "SO-1", "C1")).ErrCode)
        Dim extended As New TagObservation With {.Timestamp = Date.Now, .TagRead = Date.Now, .TagNumber = "T3",
            .ExtendedSerialTag = New ExtendedSerialTag With {.SerialNumber = 1043, .OrderNumber1 = 5, .OrderNumber2 = "SO-1", .LotNumber = 8, .CustomerNumber = "C1"}}
        Assert.Equal(ErrorCode.NoError, station.LogTagObservation(extended).ErrCode)

        Dim rows = StandIn.Rows("TagObservationLog")
        Assert.Equal(3, rows.Count)
        ' Rows are compared by position, in the order the observations were logged.
        Assert.All(rows, Sub(r) Assert.Equal("Line1", r("StationName")))
        Assert.Equal({"T1", "K1", "3", "2", "SO-1"}, {rows(0)("TagNumber"), rows(0)("Code1"), CStr(rows(0)("ReaderId")), CStr(rows(0)("Antenna")), rows(0)("OrderNumber")})
        ' A plain observation leaves every serial column null.
        Assert.Equal(DBNull.Value, rows(0)("SerialNumber"))
        ' A SerialTag's order number goes into SerialNumberOrderNumber2, while OrderNumber1 stays
        ' null. An ExtendedSerialTag fills both columns.
        Assert.Equal({"1042", "SO-1", "7", "C1"}, {CStr(rows(1)("SerialNumber")), rows(1)("SerialNumberOrderNumber2"), CStr(rows(1)("SerialNumberOrderLotNumber")), rows(1)("SerialNumberCustomerNumber")})
        Assert.Equal(DBNull.Value, rows(1)("SerialNumberOrderNumber1"))
        Assert.Equal({"1043", "5", "SO-1", "8"}, {CStr(rows(2)("SerialNumber")), CStr(rows(2)("SerialNumberOrderNumber1")), rows(2)("SerialNumberOrderNumber2"), CStr(rows(2)("SerialNumberOrderLotNumber"))})

        ' A serial number the procedure cannot take is not saved.
        Dim reply As StationReply = station.LogTagObservation(SerialObservation(70000, "SO-1", "C1"))
        Assert.Equal(ErrorCode.DBTranRollBack, reply.ErrCode)
        ' The refused observation adds no row: the reply reports the transaction rolled back and
        ' the count stays at 3.
        Assert.Equal(3, rows.Count)
    End Sub

    <Fact>
    Public Sub SerialNumberDuplicateCheck_LooksForTheSerialOfThatCustomer()
        CoreHost.ResetStations()
        Dim station As IGalaxyTrackData = CoreHost.Station()
        station.LogTagObservation(SerialObservation(1042, "SO-1", "C1"))
        Dim isDuplicate As Boolean
        ' A duplicate needs both the customer and the serial to match: 1042 of C1 is found, 1043
        ' of C1 and 1042 of C2 are not.
        Assert.Equal(ErrorCode.NoError, station.IsSerialNumberDuplicate("C1", "1042", isDuplicate).ErrCode)
        Assert.True(isDuplicate)
        station.IsSerialNumberDuplicate("C1", "1043", isDuplicate)
        Assert.False(isDuplicate)
        station.IsSerialNumberDuplicate("C2", "1042", isDuplicate)
        Assert.False(isDuplicate)
    End Sub

    <Theory>
    <InlineData("NONE", ErrorCode.ShopOrderNotFound, "Unable to find entries for shop order 'NONE'.")>
    <InlineData("TWO", ErrorCode.TooManyObservations, "Multiple sales orders found for this shop order.  Can not determine serial numbers.")>
    <InlineData("BADFIRST", ErrorCode.InvalidSNRange, "Invalid first serial number in string.")>
    <InlineData("BADSECOND", ErrorCode.InvalidSNRange, "Invalid second serial number in string.")>
    <InlineData("PREFIX", ErrorCode.InvalidSNRange, "Prefixes don't match in sales order.")>
    <InlineData("LENGTH", ErrorCode.InvalidSNRange, "Beginning and ending serial numbers not the same length")>
    <InlineData("USEDUP", ErrorCode.InvalidSNRange, "Last observed suffix was less than first of sales order.")>
    <InlineData("LETTERS", ErrorCode.DontKnow, Nothing)>
    Public Sub SalesData_RefusesOrdersItCannotNumber(ByVal ShopOrder As String, ByVal Code As ErrorCode, ByVal Message As String)
        ' Each shop order is built to fail in one way. TWO maps to two sales orders. BADFIRST and
        ' BADSECOND have a blank bound. PREFIX has prefixes that differ. LENGTH has bounds of
        ' different length. USEDUP has a range ending at AB1010. LETTERS has a range with no
        ' numeric suffix.
        CoreHost.ResetStations(CoreHost.Stations & vbLf & "[06501.ShopOrders]" & vbLf & "ShopOrderNbr|CustomerNbr|SalesOrderNbr|StartingSerialNumber|EndingSerialNumber" & vbLf &
            "TWO|C2|S2|AB1|AB9" & vbLf & "TWO|C2|S3|AB1|AB9" & vbLf & "BADFIRST|C3|S4| |AB9" & vbLf & "BADSECOND|C3|S5|AB1| " & vbLf &
            "PREFIX|C4|S6|AB1000|CD1999" & vbLf & "LENGTH|C5|S7|AB100|AB1999" & vbLf & "USEDUP|C6|S8|AB1000|AB1010" & vbLf & "LETTERS|C7|S9|1X2Y|1X2Z")
        Dim station As IGalaxyTrackData = CoreHost.Station()
        ' Serial 1010 uses up USEDUP's range. As the next test shows, numbering resumes after the
        ' last suffix used, which here would be 1011, past the range's end.
        station.LogTagObservation(SerialObservation(1010, "USEDUP", "C6"))

        Dim reply As SalesDataReply = station.GetSalesData(ShopOrder)
        Assert.Equal(Code, reply.ErrCode)
        ' For LETTERS only the code is checked; its message is not asserted.
        If Message IsNot Nothing Then Assert.Equal(Message, reply.ErrMsg)
    End Sub

    <Fact>
    Public Sub SalesData_ResumesNumberingAfterTheLastSuffixUsed()
        CoreHost.ResetStations(CoreHost.Stations & vbLf & "[06501.ShopOrders]" & vbLf & "ShopOrderNbr|CustomerNbr|SalesOrderNbr|StartingSerialNumber|EndingSerialNumber" & vbLf &
                               "SO-100|C100|S-500|AB1000|AB1999")
        Dim station As IGalaxyTrackData = CoreHost.Station()
        Dim reply As SalesDataReply = station.GetSalesData("SO-100")
        Assert.Equal(ErrorCode.NoError, reply.ErrCode)
        ' AB1000–AB1999 is split into the shared prefix "AB" and the numeric bounds of the range.
        Assert.Equal({"C100", "S-500", "AB", "1000", "1999"}, {reply.CustomerNumber, reply.SalesOrder, reply.Prefix, reply.BeginSN, reply.EndSN})

        ' Once serial 1042 is logged for SO-100, the next reply starts at 1043 and keeps the end
        ' of the range. A shop order with nothing logged starts at its first serial.
        station.LogTagObservation(SerialObservation(1042, "SO-100", "C100"))
        reply = station.GetSalesData("SO-100")
        Assert.Equal(ErrorCode.NoError, reply.ErrCode)
        Assert.Equal({"AB", "1043", "1999"}, {reply.Prefix, reply.BeginSN, reply.EndSN})
    End Sub

    <Fact>
    Public Sub GetVersion_OnBothServices()
        ' Subscriber returns the shared session, so this also checks that this session still
        ' answers after earlier tests.
        Dim ui As IGalaxyTrackHostService = CoreHost.Subscriber(New EventRecorder)
        Assert.Equal(BuildInfo.VersionText, ui.GetVersion())
        Assert.Equal(BuildInfo.VersionText, CoreHost.Station().GetVersion())
    End Sub

    <Fact>
    Public Sub HostService_ListsStations_ReloadsThemWithEvents_AndSetsTheLogLevel()
        CoreHost.ResetStations()
        Dim events As New EventRecorder
        ' A session of its own, because Unsubscribe below must not cut the shared session off from
        ' later tests.
        Dim ui As IGalaxyTrackHostService = CoreHost.NewSession(events)
        Dim listed As List(Of StationInfo) = ui.GetAllStations()
        Assert.Equal({"Dock2", "Line1"}, listed.Select(Function(s) s.StnMaster.Name).OrderBy(Function(n) n))
        Assert.Equal("D2", listed.Single(Function(s) s.StnMaster.Name = "Dock2").StnMaster.StationAlias)

        ' The tables change without ResetStations, so the Core keeps its old list until the UI
        ' asks it to reload.
        StandIn.Reset("[GalaxyTrack.Stations]" & vbLf & "Name|Description|IPAddress|Alias" & vbLf &
                      "Line1|Assembly line one|127.0.0.1|" & vbLf & "Pack3|Packing 3|10.1.1.3|")
        Assert.True(ui.UpdateStationList())
        ' WaitFor takes and discards the events it skips, so these four waits also require this
        ' order: Updated for Line1, then UpdateComplete, then Removed for Dock2, then Added for
        ' Pack3.
        Assert.Equal("Assembly line one", events.WaitFor(StationEventType.Updated, "Line1").StnMaster.Description)
        events.WaitFor(StationEventType.UpdateComplete, "Line1")
        events.WaitFor(StationEventType.Removed, "Dock2")
        events.WaitFor(StationEventType.Added, "Pack3")

        ' A reload with nothing changed raises no Updated.
        Assert.True(ui.UpdateStationList())
        events.WaitFor(StationEventType.UpdateComplete, "Pack3")
        ' After the second UpdateComplete, anything still arriving must not include Updated.
        Assert.DoesNotContain(StationEventType.Updated, events.Drain())

        ui.SetLogLevel(3)
        ' Level 3 sets the Core's default logger to Debug.
        Assert.Equal(RenleTro.Logger.LogLevel.Debug, RenleTro.Logger.Logger.DefaultLogger.Level)
        ' The logger is process-wide, so the level is set to 2 before later tests run.
        ui.SetLogLevel(2)
        ' After Unsubscribe the session gets no more events, though it stays open.
        ui.Unsubscribe()
        ' The reload still succeeds for an unsubscribed session, but Drain must find no event at
        ' all.
        Assert.True(ui.UpdateStationList())
        Assert.Empty(events.Drain())
    End Sub

    <Fact>
    Public Sub AClosedSubscriber_StopsNeitherStationCallsNorOtherSubscribers_AndIsDropped()
        CoreHost.ResetStations()
        ' The aborted session stays on the host service's subscriber list until a callback to it
        ' fails.
        Dim gone As IGalaxyTrackHostService = CoreHost.NewSession(New EventRecorder)
        CType(gone, ICommunicationObject).Abort()
        Dim events As New EventRecorder
        CoreHost.Subscriber(events)
        Dim station As IGalaxyTrackData = CoreHost.Station()
        ' The log file is shared by the whole run, so failures are counted before and after an
        ' action rather than in absolute terms.
        Dim failures As Func(Of Integer) = Function() Text.RegularExpressions.Regex.Matches(IO.File.ReadAllText(RenleTro.Logger.Logger.LogFile), "Failed trying to update subscriber").Count
        Dim failedBefore As Integer = failures()

        Assert.Equal(ErrorCode.NoError, station.StationLogOn().ErrCode)
        events.WaitFor(StationEventType.LocalConnectionChanged, "Line1")
        ' The log-on event reached the live subscriber even though the call to the aborted one
        ' failed and was logged.
        Assert.True(failures() > failedBefore)
        ' The failed channel was dropped: it is not called, nor logged, again.
        failedBefore = failures()
        Assert.Equal(ErrorCode.NoError, station.StationLogOff().ErrCode)
        events.WaitFor(StationEventType.LocalConnectionChanged, "Line1")
        ' The log-off raises the same kind of event, yet the failure count does not rise.
        Assert.Equal(failedBefore, failures())
    End Sub

    <Fact>
    Public Sub IdleCheck_TakesAStationSilentFor15MinutesOffLine()
        CoreHost.ResetStations()
        CoreHost.Station().StationLogOn()
        Dim events As New EventRecorder
        CoreHost.Subscriber(events)
        Dim line1 As StationInfo = CoreHost.Stn("Line1")
        ' The timer's private handler is called through reflection instead of waiting for the
        ' timer. Sender and event arguments are passed as Nothing.
        Dim idleTimerElapsed As Reflection.MethodInfo = GetType(StationManager).GetMethod("OnCheckForIdleStations", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

        ' 14 minutes of silence is within the 15-minute limit: no event, and Line1 stays on line.
        line1.LastTxTime = Date.Now.AddMinutes(-14)
        idleTimerElapsed.Invoke(Core.StnManager, {Nothing, Nothing})
        Assert.Empty(events.Drain())
        Assert.True(line1.IsOnLine)

        ' At 16 minutes Line1 is past the limit and is taken off line, with an event to
        ' subscribers.
        line1.LastTxTime = Date.Now.AddMinutes(-16)
        idleTimerElapsed.Invoke(Core.StnManager, {Nothing, Nothing})
        Assert.False(events.WaitFor(StationEventType.LocalConnectionChanged, "Line1").IsOnLine)
        Assert.False(line1.IsOnLine)
    End Sub
End Class
