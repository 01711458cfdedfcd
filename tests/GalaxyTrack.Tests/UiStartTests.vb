Imports System.Collections.ObjectModel
Imports GalaxyTrack_UI
Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>
''' The UI's start, its check boxes, its database event log and Exit.
''' </summary>
Public Class UiStartTests
    <Fact>
    Public Sub Startup_CopiesTheEarlierSettingsOnce_IntoTheUiSettingsFile()
        UiHost.PrepareSettings()
        ' The data source is saved here because the startup copy overwrites it with the host from
        ' the connection string, and the Finally block must put back the database the other tests
        ' use.
        Dim saved As String = App.Configuration.SQLDataSource
        Try
            With My.Settings
                .SettingsUpgraded = True
                .StationViewOrder = "Dock2,Line1"
                .Bounds = New Drawing.Rectangle(10, 20, 600, 300)
                .WindowState = Windows.Forms.FormWindowState.Maximized
                .KeepWindowOnTop = True
                .MinimizeToSysTray = True
                ' The startup copy is expected to split this connection string into data source,
                ' catalog, user and password. Because it carries a User ID and Password, the
                ' assertion below expects integrated security to be off.
                .GalaxyTrackSqlConnectionString = "Data Source=dbhost,1500;Initial Catalog=Cat1;User ID=u1;Password=p1"
            End With
            ' Clearing the flag in the configuration is what lets OnStartup perform the copy. The
            ' copy then sets the flag again, as checked at the first assertion.
            App.Configuration.SettingsUpgraded = False
            ' OnStartup is a non-public instance method. Reflection runs it on a fresh
            ' StartupApplication without starting the whole application.
            Dim startup As Reflection.MethodInfo = GetType(AppStartup.StartupApplication).GetMethod("OnStartup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim args As New StartupEventArgs(New ReadOnlyCollection(Of String)(New String() {}))
            startup.Invoke(New AppStartup.StartupApplication, {args})

            With App.Configuration
                Assert.True(.SettingsUpgraded)
                Assert.Equal({"Dock2,Line1", "dbhost,1500", "Cat1", "u1", "p1"}, {.StationViewOrder, .SQLDataSource, .SQLInitialCatalog, .SQLUser, .SQLPassword})
                Assert.Equal(New Drawing.Rectangle(10, 20, 600, 300), .Bounds)
                Assert.Equal(Windows.Forms.FormWindowState.Maximized, .WindowState)
                Assert.True(.KeepWindowOnTop AndAlso .MinimizeToSysTray AndAlso Not .SQLIntegratedSecurity)
            End With
            ' The copied values must also reach the settings file on disk, not only the
            ' configuration in memory.
            Assert.Contains("dbhost,1500", IO.File.ReadAllText(UiHost.SettingsFile))

            ' Once copied, never again.
            My.Settings.StationViewOrder = "Other"
            ' My.Settings now holds "Other". SettingsUpgraded is already true, so this second
            ' start leaves the copied "Dock2,Line1" untouched.
            startup.Invoke(New AppStartup.StartupApplication, {args})
            Assert.Equal("Dock2,Line1", App.Configuration.StationViewOrder)
        Finally
            ' These defaults are restored and written to disk because the startup already
            ' persisted the copied values, and every later test reads the same settings file.
            App.Configuration.StationViewOrder = ""
            App.Configuration.SQLDataSource = saved
            App.Configuration.SQLInitialCatalog = "GalaxyTrack"
            App.Configuration.SQLUser = StandIn.User
            App.Configuration.SQLPassword = StandIn.Password
            App.Configuration.Write()
        End Try
    End Sub

    <Fact>
    Public Sub MainWindow_ShowsTheDatabaseAndCoreStatus_AndRestoresTheSavedWindow()
        UiHost.PrepareSettings()
        App.Configuration.Bounds = New Drawing.Rectangle(40, 50, 700, 420)
        App.Configuration.WindowState = Windows.Forms.FormWindowState.Normal
        App.Configuration.KeepWindowOnTop = True
        App.Configuration.MinimizeToSysTray = False
        ' The form is expected to take its bounds and TopMost from the configuration set above. No
        ' Core runs in this test, so its status reads Disconnected while the database reads
        ' Connected.
        UiHost.WithMainWindow(
            Sub(form)
                Assert.Equal("Database: Connected", form.tsslDatabaseStatus.Text)
                Assert.Equal("GalaxyTrack Core: Disconnected", form.tsslHostServiceStatus.Text)
                Assert.Equal(New Drawing.Rectangle(40, 50, 700, 420), form.Bounds)
                Assert.True(form.TopMost)
                Assert.True(form.chkKeepWindowOnTop.Checked)
                Assert.False(form.chkMinimizeToSysTray.Checked)
            End Sub)

        Dim saved As String = App.Configuration.SQLDataSource
        ' The data source is pointed at a local port from StandIn.FreePort, so this second window
        ' is expected to report the database as Disconnected.
        App.Configuration.SQLDataSource = "127.0.0.1," & StandIn.FreePort()
        Try
            UiHost.WithMainWindow(Sub(form) Assert.Equal("Database: Disconnected", form.tsslDatabaseStatus.Text))
        Finally
            ' Restoring the data source in Finally keeps later tests from inheriting the
            ' unreachable port if the assertion fails.
            App.Configuration.SQLDataSource = saved
        End Try
    End Sub

    <Fact>
    Public Sub CheckBoxes_AndTheWindow_AreSavedOnExit()
        UiHost.PrepareSettings()
        App.Configuration.KeepWindowOnTop = False
        App.Configuration.MinimizeToSysTray = False
        UiHost.WithMainWindow(
            Sub(form)
                form.chkKeepWindowOnTop.Checked = True
                form.chkMinimizeToSysTray.Checked = True
                form.Bounds = New Drawing.Rectangle(30, 30, 640, 400)
                ' Leaving through the File menu's Exit is the path expected to save the check
                ' boxes and bounds.
                form.mnuFileExit.PerformClick()
            End Sub)

        ' Both flags are cleared in memory before Read, so the assertions can only pass if Read
        ' loads the values written on Exit.
        App.Configuration.KeepWindowOnTop = False
        App.Configuration.MinimizeToSysTray = False
        App.Configuration.Read()
        Assert.True(App.Configuration.KeepWindowOnTop)
        Assert.True(App.Configuration.MinimizeToSysTray)
        Assert.Equal(New Drawing.Rectangle(30, 30, 640, 400), App.Configuration.Bounds)
        UiHost.WithMainWindow(
            Sub(form)
                Assert.True(form.chkKeepWindowOnTop.Checked)
                Assert.True(form.chkMinimizeToSysTray.Checked)
                ' These are unchecked without using Exit. The next window still shows them
                ' unchecked, so the change persists by some other path than the menu.
                form.chkKeepWindowOnTop.Checked = False
                form.chkMinimizeToSysTray.Checked = False
            End Sub)
        UiHost.WithMainWindow(
            Sub(form)
                Assert.False(form.chkKeepWindowOnTop.Checked)
                Assert.False(form.chkMinimizeToSysTray.Checked)
            End Sub)
    End Sub

    <Fact>
    Public Sub UiEvents_ReachTheEventLog_AndAFailedWriteIsNotLoggedBackIntoIt()
        UiHost.PrepareSettings()
        ' Reset empties the tables, so Assert.Single counts only the rows this test writes.
        StandIn.Reset()
        Assert.True(DBManager.GetInstance().OpenDatabase(AppSupport.ConnectionStrings.GetConnectionString(), 5))
        AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Warning, "UI event {0}", "one")
        ' Only the Warning message from LogMsgUncond is expected as a row, formatted from "UI
        ' event {0}" and "one". This Debug message writes none.
        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Debug, "below the level")
        Dim row = Assert.Single(StandIn.Rows("EventLog"))
        Assert.Equal("UI event one", row("Message"))

        ' With the database gone, LogEvent fails and logs that failure through the same logger: the
        ' nested message goes to the log file only.
        StandIn.Server.Stop()
        Try
            ' With the server stopped, the logger's attempt to write this event to the database
            ' fails.
            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Info, "while the database is down")
        Finally
            StandIn.Server.Start()
            ' Clearing the pools after restarting stops later tests from drawing connections that
            ' were opened to the stopped server.
            SqlClient.SqlConnection.ClearAllPools()
        End Try
        ' The log file holds both this message and the LogEvent failure. The EventLog table still
        ' has one row, so the failure was not written back into it.
        Dim log As String = IO.File.ReadAllText(RenleTro.Logger.Logger.LogFile)
        Assert.Contains("while the database is down", log)
        Assert.Contains("DBManager.LogEvent: ", log)
        Assert.Single(StandIn.Rows("EventLog"))
    End Sub
End Class
