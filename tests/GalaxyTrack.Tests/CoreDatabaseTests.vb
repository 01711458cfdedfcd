Imports GalaxyTrack_Core
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Toter

''' <summary>
''' The Core's DBManager calls and the database purge against the stand-in SQL Server.
''' </summary>
Public Class CoreDatabaseTests
    Private Shared Function OpenDb() As DBManager
        Dim db As New DBManager
        Assert.True(db.OpenDatabase(StandIn.ConnectionString(), 5))
        Return db
    End Function

    Private Shared Function Stamp(ByVal Value As Date) As String
        Return Value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub StationCalls_AddListUpdateDelete()
        ' Starts from empty tables, which the single-row and empty-list assertions below depend
        ' on.
        StandIn.Reset()
        Dim db As DBManager = OpenDb()

        Assert.True(db.AddStation(New StationConfig With {.Name = "L1", .Description = "Line 1", .StationType = "Reader", .StationAlias = "A1"}, 0))
        ' A second add under an existing name fails, so the list still holds only the first
        ' station.
        Assert.False(db.AddStation(New StationConfig With {.Name = "L1", .Description = "Again", .StationType = "Reader"}, 1))
        Dim listed As StationConfig = Assert.Single(db.GetStationList())
        Assert.Equal({"L1", "Line 1", "Reader", "A1"}, {listed.Name, listed.Description, listed.StationType, listed.StationAlias})

        Assert.True(db.UpdateStation(New StationConfig With {.Name = "L1", .Description = "Line one", .StationType = "Reader", .StationAlias = ""}))
        listed = Assert.Single(db.GetStationList())
        Assert.Equal("Line one", listed.Description)
        ' An empty alias written by UpdateStation reads back as Nothing, not as an empty string.
        Assert.Null(listed.StationAlias)
        Assert.False(db.UpdateStation(New StationConfig With {.Name = "Nope", .Description = "x", .StationType = "Reader"}))

        Assert.True(db.DeleteStation("L1"))
        ' Deleting a name that is already gone returns False.
        Assert.False(db.DeleteStation("L1"))
        Assert.Empty(db.GetStationList())
    End Sub

    <Fact>
    Public Sub LogEvent_AddsAnEventLogRow()
        StandIn.Reset()
        Assert.True(OpenDb().LogEvent(Date.Now, "Warning", "disk almost full"))
        Dim row = Assert.Single(StandIn.Rows("EventLog"))
        Assert.Equal({"Warning", "disk almost full"}, {row("Level"), row("Message")})
    End Sub

    <Fact>
    Public Sub UnpostedTagObservations_CountListNextAndMarkPosted()
        ' Each seeded section is a [schema.table] header, a pipe-separated column line and one
        ' line per row. Rows 7 and 8 leave PostDate empty and count as unposted, while row 9 is
        ' posted, which gives the count of 2.
        StandIn.Reset("[GalaxyTrack.TagObservationLog]" & vbLf &
                      "Id|Timestamp|TagNumber|StationName|ReaderName|ReaderId|Antenna|Rssi|ErrorCode|PostDate" & vbLf &
                      "7|2026-01-02 10:00:00|T7|L1|R1|1|2|-40|0|" & vbLf &
                      "8|2026-01-02 10:01:00|T8|L1|R1|1|3|-41|0|" & vbLf &
                      "9|2026-01-02 10:02:00|T9|L1|R1|1|1|-42|0|2026-01-03 00:00:00")
        Dim db As DBManager = OpenDb()
        Assert.Equal(2, db.GetUnPostedTagObservationCount())

        Dim list As List(Of TagObservation) = Nothing
        ' The first argument caps the rows returned, so asking for 1 yields only the earliest
        ' unposted row, Id 7.
        Assert.True(db.GetUnpostedTagObservations(1, list))
        Dim first As TagObservation = Assert.Single(list)
        ' Code1 carries the seeded TagNumber. The numeric fields are turned into strings so one
        ' array comparison covers them all.
        Assert.Equal({"7", "T7", "L1", "2", "-40"}, {CStr(first.RecordId), first.Code1, first.StationName, CStr(first.Antenna), CStr(first.Rssi)})

        Dim nextObs As TagObservation = Nothing
        ' Once row 7 is posted, the next call returns row 8. After 8 is posted, the call returns
        ' False and sets its argument to Nothing.
        Assert.True(db.GetNextUnpostedTagObservation(nextObs))
        Assert.Equal(7L, nextObs.RecordId)
        Assert.True(db.UpdateTagObservationPostDate(7))
        Assert.Equal(1, db.GetUnPostedTagObservationCount())
        Assert.True(db.GetNextUnpostedTagObservation(nextObs))
        Assert.Equal(8L, nextObs.RecordId)
        Assert.True(db.UpdateTagObservationPostDate(8))
        Assert.False(db.GetNextUnpostedTagObservation(nextObs))
        Assert.Null(nextObs)
        ' With nothing unposted, the list call also returns False and hands back an empty list,
        ' even when asked for 5.
        Assert.False(db.GetUnpostedTagObservations(5, list))
        Assert.Empty(list)
    End Sub

    <Fact>
    Public Sub DatabaseDown_CallsReturnFalseOrEmpty_AndTheCountThrows()
        Dim db As New DBManager
        ' FreePort gives a port nothing listens on, so the open fails. The calls after it return
        ' False or an empty list, while the unposted count throws.
        Assert.False(db.OpenDatabase(StandIn.ConnectionString(StandIn.FreePort()), 5))
        Assert.Empty(db.GetStationList())
        Assert.False(db.AddStation(New StationConfig With {.Name = "L1", .StationType = "Reader"}, 0))
        Assert.False(db.LogEvent(Date.Now, "Info", "x"))
        Dim list As List(Of TagObservation) = Nothing
        Assert.False(db.GetUnpostedTagObservations(5, list))
        Assert.ThrowsAny(Of Exception)(Function() db.GetUnPostedTagObservationCount())
    End Sub

    <Fact>
    Public Sub PurgeManager_DeletesRowsOlderThanTheirRetentionDays()
        Dim old As String = Stamp(Date.UtcNow.AddDays(-200))
        Dim recent As String = Stamp(Date.UtcNow.AddDays(-20))
        StandIn.Reset("[GalaxyTrack.EventLog]" & vbLf & "Timestamp|Level|Message" & vbLf &
                      old & "|Info|old" & vbLf & recent & "|Info|recent" & vbLf &
                      "[GalaxyTrack.TagObservationLog]" & vbLf & "Timestamp|TagNumber" & vbLf &
                      old & "|old" & vbLf & recent & "|recent")
        ' The 200-day-old event row is past 180 days and goes, while the 20-day-old one stays.
        ' Both tag rows are past 10 days and go.
        App.Configuration.EventLogPurgeDays = 180
        App.Configuration.TagObservationLogPurgeDays = 10
        Dim mgr As New DatabasePurgeManager
        mgr.Start()
        Try
            ' The purge timer's handler, as the timer calls it when it elapses.
            GetType(DatabasePurgeManager).GetMethod("PurgeTimer_Elapsed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(mgr, {Nothing, Nothing})
            ' Polls for up to 10 seconds until the tag table is empty, rather than assuming the
            ' purge has finished when Invoke returns.
            Dim deadline As Date = Date.Now.AddSeconds(10)
            While StandIn.Rows("TagObservationLog").Count > 0 AndAlso Date.Now < deadline
                Threading.Thread.Sleep(50)
            End While
        Finally
            ' Runs even if the handler or the wait throws. It stops the manager and sets tag
            ' retention back to 0, so the 10-day value does not reach other tests.
            RenleTro.Threading.ThreadManager.ShutdownThreads(5000, mgr)
            App.Configuration.TagObservationLogPurgeDays = 0
        End Try
        Assert.Equal("recent", Assert.Single(StandIn.Rows("EventLog"))("Message"))
        Assert.Empty(StandIn.Rows("TagObservationLog"))
    End Sub

    <Fact>
    Public Sub PurgeTable_DeletesInBatchesUntilAShortBatch_AndReturnsFalseOnAnError()
        Dim rows As New Text.StringBuilder("[GalaxyTrack.EventLog]" & vbLf & "Timestamp|Level|Message" & vbLf)
        For i As Integer = 1 To 5
            rows.AppendLine(Stamp(New Date(2020, 1, i)) & "|Info|old" & i)
        Next
        rows.Append(Stamp(New Date(2025, 1, 1)) & "|Info|new")
        StandIn.Reset(rows.ToString())
        ' Deletes at most @batch rows older than @purgeDate and puts the deleted count in @rowCnt.
        ' With a batch of 2, the five 2020 rows go as 2, 2, then 1, and the short batch of 1 ends
        ' the loop, leaving the 2025 row.
        Const purgeSql As String = "DELETE TOP (@batch) EventLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"

        ' Given this statement instead, PurgeTable returns False and all six rows are still there.
        Assert.False(DatabasePurgeManager.PurgeTable(New SqlClient.SqlConnection(StandIn.ConnectionString()), "DELETE EventLog", 2, New Date(2024, 1, 1)))
        Assert.Equal(6, StandIn.Rows("EventLog").Count)

        Assert.True(DatabasePurgeManager.PurgeTable(New SqlClient.SqlConnection(StandIn.ConnectionString()), purgeSql, 2, New Date(2024, 1, 1)))
        Assert.Equal("new", Assert.Single(StandIn.Rows("EventLog"))("Message"))
    End Sub
End Class
