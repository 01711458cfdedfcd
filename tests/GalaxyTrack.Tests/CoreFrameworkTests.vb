Imports GalaxyTrack_Core
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Toter
Imports RenleTro.Logger
Imports RenleTro.Threading

''' <summary>
''' The logger, thread and status rules that the Core's services rest on. The logger is one per process,
''' so these run in one collection.
''' </summary>
<Collection("Logger")>
Public Class CoreFrameworkTests
    ''' <summary>
    ''' Points the shared Logger at a fresh temp file, runs the action and returns what it wrote.
    ''' Finally puts the old file back and resets the level to Info, so a level set inside the
    ''' action does not reach other tests.
    ''' </summary>
    Private Shared Function WithLogFile(ByVal Action As Action) As String
        Dim saved As String = Logger.LogFile
        Logger.LogFile = IO.Path.GetTempFileName()
        Try
            Action()
            Return IO.File.ReadAllText(Logger.LogFile)
        Finally
            Logger.LogFile = saved
            Logger.DefaultLogger.Level = LogLevel.Info
        End Try
    End Function

    <Fact>
    Public Sub SetLogLevel_WritesOnlyMessagesAtOrBelowTheLevel_AndIgnoresLevelsOutsideZeroToFour()
        Dim svc As New GalaxyTrackHostService
        Dim text As String = WithLogFile(
            Sub()
                ' Level 1 passes Warning but not Info, and level 4 below passes Trace.
                svc.SetLogLevel(1)
                Logger.Log(LogLevel.Info, "info at warning level")
                Logger.Log(LogLevel.Warning, "warning at warning level")
                ' 7 is outside 0 to 4, so it is logged as invalid and level 1 stays in force,
                ' which drops the next Info line.
                svc.SetLogLevel(7)
                Logger.Log(LogLevel.Info, "info after invalid level")
                svc.SetLogLevel(4)
                Logger.Log(LogLevel.Trace, "trace at trace level")
            End Sub)

        Assert.DoesNotContain("info at warning level", text)
        Assert.Contains("warning at warning level", text)
        Assert.Contains("Invalid log level: 7", text)
        Assert.DoesNotContain("info after invalid level", text)
        Assert.Contains("trace at trace level", text)
    End Sub

    <Fact>
    Public Sub PurgeManager_StartsAndShutsDownThroughThreadManager()
        Dim text As String = WithLogFile(
            Sub()
                Dim mgr As New DatabasePurgeManager
                mgr.Start()
                ThreadManager.ShutdownThreads(5000, Nothing, mgr)
            End Sub)

        ' IndexOf gives -1 for a missing message, so these checks need all three lines in start,
        ' shut down, exit order.
        Dim starting As Integer = text.IndexOf("Purge Manager Starting.")
        Dim stopping As Integer = text.IndexOf("Purge Manager Shutting Down.")
        Assert.True(starting >= 0, text)
        Assert.True(stopping > starting, text)
        Assert.True(text.IndexOf("Purge Manager Exited.") > stopping, text)
    End Sub

    <Fact>
    Public Sub StationStatusEvent_FlagsOnlyWhatChanged()
        Dim master As New StationMaster With {.Name = "S1", .IPAddress = "127.0.0.1"}
        Dim old As New StationStatus(TimeSpan.Zero, True, False, True)

        ' Only the uptime differs, and that alone does not mark the status as changed.
        Dim same = StationStatusEvent.CreateStationStatusEvent(master, old, New StationStatus(TimeSpan.FromMinutes(5), True, False, True))
        Assert.False(same.IsChanged)

        ' Running going from False to True sets IsRunningChanged and no other flag.
        Dim running = StationStatusEvent.CreateStationStatusEvent(master, old, New StationStatus(TimeSpan.Zero, True, True, True))
        Assert.True(running.IsChanged)
        Assert.True(running.IsRunningChanged)
        Assert.False(running.IsEnabledChanged Or running.ReaderOnLineChanged Or running.IsOnLineChanged)

        Dim offline As New StationStatus
        ' Copies the old status and flips only IsOnLine, so the event flags only IsOnLineChanged.
        offline.Set(old)
        offline.IsOnLine = False
        Dim wentOffline = StationStatusEvent.CreateStationStatusEvent(master, old, offline)
        Assert.True(wentOffline.IsOnLineChanged)
        Assert.False(wentOffline.IsEnabledChanged Or wentOffline.IsRunningChanged Or wentOffline.ReaderOnLineChanged)
        ' The event holds the same StationMaster instance it was given.
        Assert.Same(master, wentOffline.StnConfig)
    End Sub
End Class
