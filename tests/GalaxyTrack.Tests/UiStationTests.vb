Imports GalaxyTrack_UI
Imports GalaxyTrackHostLibrary
Imports RenleTro.GalaxyTrack.Toter
Imports System.Windows.Forms

''' <summary>
''' The UI's station work: the monitor grid, Edit Station Configuration, Options and
''' Force Database Update, against the Core hosted in the test process and the stand-in SQL Server.
''' </summary>
Public Class UiStationTests
    ''' <summary>
    ''' Starts the Core and opens the main form, then pumps messages (limit 40000) until the status
    ''' reads Connected and the grid has one row per Core station. It checks both because the grid
    ''' fills after the connection is made, and only then does it run Action.
    ''' </summary>
    Private Shared Sub WhenConnected(ByVal Action As Action(Of frmMain))
        UiHost.WithCoreRunning(
            Sub() UiHost.WithMainWindow(
                Sub(form)
                    UiHost.PumpUntil(Function() form.tsslHostServiceStatus.Text = "GalaxyTrack Core: Connected" AndAlso
                                                form.dgvStationStatus.Rows.Count = GalaxyTrack_Core.Core.GetAllStations().Count, 40000)
                    Action(form)
                End Sub))
    End Sub

    ''' <summary>
    ''' Invokes the protected Control.OnKeyDown by reflection, so the control's KeyDown handlers run
    ''' without real keyboard input or focus.
    ''' </summary>
    Private Shared Sub RaiseKey(ByVal Target As Control, ByVal Key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Target, {New KeyEventArgs(Key)})
    End Sub

    <Fact>
    Public Sub MonitorGrid_FillsInViewOrder_FollowsTheStations_AndDisconnectsWhenTheServiceStops()
        UiHost.PrepareSettings()
        CoreHost.ResetStations()
        ' The view order is set before the window opens, so the grid is expected to list Dock2
        ' first and then Line1.
        App.Configuration.StationViewOrder = "Dock2,Line1"
        Dim station As IGalaxyTrackData = CoreHost.Station()
        ' The station from CoreHost.Station is reset and logged off, so its Line1 row starts as
        ' "Offline" with an empty column 4.
        station.SetStationStatus(TimeSpan.Zero, False, False, False)
        station.StationLogOff()
        WhenConnected(
            Sub(form)
                Assert.Equal({"Dock2", "Line1"}, UiHost.RowNames(form))
                Assert.Equal({Drawing.Color.Black, Drawing.Color.White}, {UiHost.Cell(form, "Dock2", 0).Style.BackColor, UiHost.Cell(form, "Dock2", 0).Style.ForeColor})
                Assert.Equal(Drawing.Color.White, UiHost.Cell(form, "Line1", 0).Style.BackColor)
                Assert.Equal({"Offline", Nothing}, {UiHost.Cell(form, "Line1", 3).Value, UiHost.Cell(form, "Line1", 4).Value})

                ' Columns 3 to 6 of the Line1 row follow the station's log-on state and
                ' SetStationStatus. Each change is awaited with PumpUntil, because the update
                ' reaches the grid through the message loop.
                station.StationLogOn()
                UiHost.PumpUntil(Function() CStr(UiHost.Cell(form, "Line1", 3).Value) = "Online")
                station.SetStationStatus(TimeSpan.FromMinutes(1), True, False, True)
                UiHost.PumpUntil(Function() CStr(UiHost.Cell(form, "Line1", 4).Value) = "Enabled")
                Assert.Equal({"Stopped", "Online"}, {UiHost.Cell(form, "Line1", 5).Value, UiHost.Cell(form, "Line1", 6).Value})

                station.StationLogOff()
                UiHost.PumpUntil(Function() CStr(UiHost.Cell(form, "Line1", 3).Value) = "Offline")
                ' Logging off clears column 4 again, as it was at the start.
                Assert.Null(UiHost.Cell(form, "Line1", 4).Value)

                ' The service stops.
                IO.File.Delete("/tmp/GalaxyTrackCore.exe.lock")
                ' The form is expected to notice the stopped service and change its status label
                ' on its own, without any action from the test.
                UiHost.PumpUntil(Function() form.tsslHostServiceStatus.Text = "GalaxyTrack Core: Disconnected")
            End Sub)
        App.Configuration.StationViewOrder = ""
    End Sub

    <Fact>
    Public Sub GridEvents_AddedTwiceKeepsOneRow_UpdatedRewritesTheRow_RemovedDropsIt_EvenInASmallWindow()
        UiHost.PrepareSettings()
        CoreHost.ResetStations()
        App.Configuration.StationViewOrder = "Pack3,Line1"
        WhenConnected(
            Sub(form)
                ' A window so small that the grid shows no whole row, and the current row moves or goes.
                form.ClientSize = New Drawing.Size(form.ClientSize.Width, form.ClientSize.Height - form.dgvStationStatus.Height + 30)
                UiHost.PumpUntil(Function() form.dgvStationStatus.DisplayedRowCount(False) = 0)
                form.dgvStationStatus.CurrentCell = UiHost.Cell(form, "Line1", 0)
                ' The Core is bypassed here: the callback handler is called directly, as the Core
                ' would call it.
                Dim callback As New CoreUICallbackHandler
                Dim pack3 As New StationInfo(New StationMaster With {.Name = "Pack3", .Description = "Packing 3", .IPAddress = "10.1.1.3"})
                callback.OnStationChanged(StationEventType.Added, pack3)
                ' A second Added event for the same station must not add a second row, which the
                ' Assert.Single below confirms.
                callback.OnStationChanged(StationEventType.Added, pack3)
                ' Pack3 is first in the view order "Pack3,Line1", so it goes to the top. Dock2 is
                ' not in the view order and is expected last.
                UiHost.PumpUntil(Function() String.Join(",", UiHost.RowNames(form)) = "Pack3,Line1,Dock2")
                ' The same StationInfo object is changed and sent as Updated, and the row's column
                ' 1 is expected to show the new description.
                pack3.StnMaster.Description = "Packing three"
                callback.OnStationChanged(StationEventType.Updated, pack3)
                UiHost.PumpUntil(Function() CStr(UiHost.Cell(form, "Pack3", 1).Value) = "Packing three")
                Assert.Single(UiHost.RowNames(form), "Pack3")
                ' The row about to be removed is made current, so removal is tested on the current
                ' row while no row is displayed.
                form.dgvStationStatus.CurrentCell = UiHost.Cell(form, "Pack3", 0)
                callback.OnStationChanged(StationEventType.Removed, pack3)
                UiHost.PumpUntil(Function() Not UiHost.RowNames(form).Contains("Pack3"))
            End Sub)
        App.Configuration.StationViewOrder = ""
    End Sub

    <Fact>
    Public Sub ForceDatabaseUpdate_MakesTheCoreReload_AndTheGridFollows()
        UiHost.PrepareSettings()
        CoreHost.ResetStations()
        WhenConnected(
            Sub(form)
                ' The Stations table is replaced by these two rows, Line1 with a new description
                ' and Pack3, and Dock2 is dropped. This takes effect only after the menu item
                ' makes the Core reload.
                StandIn.Reset("[GalaxyTrack.Stations]" & vbLf & "Name|Description|IPAddress|Alias" & vbLf &
                              "Line1|Assembly line one|127.0.0.1|" & vbLf & "Pack3|Packing 3|10.1.1.3|")
                form.ForceDatabaseUpdateToolStripMenuItem.PerformClick()
                ' The names are sorted before comparing, because no view order fixes the row order
                ' in this test.
                UiHost.PumpUntil(Function() String.Join(",", UiHost.RowNames(form).OrderBy(Function(n) n)) = "Line1,Pack3" AndAlso
                                            CStr(UiHost.Cell(form, "Line1", 1).Value) = "Assembly line one")
            End Sub)
    End Sub

    <Fact>
    Public Sub EditStations_NewEditMoveDelete_SavesTheOrder_AndTheGridAndCoreFollow()
        UiHost.PrepareSettings()
        CoreHost.ResetStations()
        App.Configuration.StationViewOrder = ""
        WhenConnected(
            Sub(form)
                ' Each Expect answers the next dialog of that type when it opens. Done reports
                ' that all expectations were consumed, and Captions collects the captions of
                ' message boxes shown.
                Using driver As New DialogDriver
                    driver.Expect(Of frmEditStations)(
                        Sub(dlg)
                            ' btnNew opens the frmEditStation handled by the next expectation.
                            ' When that editor returns OK, Pack3 is the selected third item, and
                            ' MoveUp puts it between Line1 and Dock2.
                            dlg.btnNew.PerformClick()
                            Assert.True(dlg.lvwStations.Items(2).Selected)
                            dlg.btnMoveUp.PerformClick()
                            dlg.btnClose.PerformClick()
                        End Sub).Expect(Of frmEditStation)(
                        Sub(ed)
                            ed.txtName.Text = "Pack3"
                            ed.txtDescription.Text = "Packing 3"
                            ed.txtIPAddress.Text = "10.1.1.3"
                            ed.cbEnableStationAlias.Checked = True
                            ed.txtStationAliasName.Text = "P3"
                            ed.btnOK.PerformClick()
                        End Sub)
                    form.mnuToolsEditStations.PerformClick()
                    Assert.True(driver.Done)
                    Assert.Empty(driver.Captions)
                End Using
                ' The list order from the dialog is saved as the view order: Line1, then the moved
                ' Pack3, then Dock2.
                Assert.Equal("Line1,Pack3,Dock2", App.Configuration.StationViewOrder)
                UiHost.PumpUntil(Function() String.Join(",", UiHost.RowNames(form)) = "Line1,Pack3,Dock2")
                Assert.Equal(Drawing.Color.Black, UiHost.Cell(form, "Pack3", 0).Style.BackColor)
                ' The new station is written to the Stations table, and the alias is stored
                ' because its check box was ticked.
                Dim row = StandIn.Rows("Stations").Single(Function(r) CStr(r("Name")) = "Pack3")
                Assert.Equal({"Packing 3", "10.1.1.3", "P3"}, {row("Description"), row("IPAddress"), row("Alias")})

                ' The keys: Delete (confirmed), Shift+Down, Enter to edit.
                Using driver As New DialogDriver
                    driver.Expect(Of frmEditStations)(
                        Sub(dlg)
                            Assert.Equal({"Line1", "Pack3", "Dock2"}, dlg.lvwStations.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
                            ' Deleting Dock2 asks for confirmation, which is answered Yes.
                            ' Shift+Down then moves the selected Line1 below Pack3, giving
                            ' "Pack3,Line1", and Enter opens the editor for Line1.
                            dlg.lvwStations.Items(2).Selected = True
                            RaiseKey(dlg.lvwStations, Keys.Delete)
                            dlg.lvwStations.Items(0).Selected = True
                            RaiseKey(dlg.lvwStations, Keys.Down Or Keys.Shift)
                            RaiseKey(dlg.lvwStations, Keys.Enter)
                            dlg.btnClose.PerformClick()
                        End Sub).ExpectMessageBox(DialogResult.Yes).Expect(Of frmEditStation)(
                        Sub(ed)
                            ' The name box is disabled when an existing station is edited.
                            Assert.False(ed.txtName.Enabled)
                            ed.txtDescription.Text = "Assembly line one"
                            ed.btnOK.PerformClick()
                        End Sub)
                    form.mnuToolsEditStations.PerformClick()
                    Assert.True(driver.Done)
                    Assert.Equal({"Delete Confirmation"}, driver.Captions)
                End Using
                Assert.Equal("Pack3,Line1", App.Configuration.StationViewOrder)
                UiHost.PumpUntil(Function() String.Join(",", UiHost.RowNames(form)) = "Pack3,Line1" AndAlso
                                            CStr(UiHost.Cell(form, "Line1", 1).Value) = "Assembly line one")
            End Sub)
        App.Configuration.StationViewOrder = ""
    End Sub

    <Fact>
    Public Sub EditStation_RefusesBadOrDuplicateEntries()
        UiHost.PrepareSettings()
        Dim existing As New List(Of StationMaster) From {New StationMaster With {.Name = "Line1", .Description = "Assembly line 1", .IPAddress = "127.0.0.1"}}
        Using driver As New DialogDriver, ed As New frmEditStation(Nothing, existing)
            ' Three message boxes are expected: a duplicate name, an out-of-range address and a
            ' duplicate address.
            driver.ExpectMessageBox(DialogResult.OK).ExpectMessageBox(DialogResult.OK).ExpectMessageBox(DialogResult.OK)
            ed.Show()
            ed.txtDescription.Text = "A line"
            ed.txtIPAddress.Text = "10.1.1.3"
            ' Both names leave OK disabled. PerformClick on a disabled button raises no Click, so
            ' neither adds a message box.
            For Each refused As String In {"Bad name!", ""}
                ed.txtName.Text = refused
                Assert.False(ed.btnOK.Enabled)
                ed.btnOK.PerformClick()
            Next
            ' "Line1" is already in the existing list, which gives the first box.
            ed.txtName.Text = "Line1"
            ed.btnOK.PerformClick()
            ed.txtName.Text = "Pack3"
            ed.txtIPAddress.Text = "300.1.1.3"
            ed.btnOK.PerformClick()
            ed.txtIPAddress.Text = "127.0.0.1"
            ed.btnOK.PerformClick()
            ed.txtIPAddress.Text = "10.1.1.3"
            ed.cbEnableStationAlias.Checked = True
            ed.txtStationAliasName.Text = "bad alias"
            ' The control validated last decides whether OK is enabled.
            ed.txtDescription.Text = "Another line"
            ' With the bad alias, this click neither closes the dialog nor shows a fourth box.
            ed.btnOK.PerformClick()
            Assert.Equal({"Station", "Station", "Station"}, driver.Captions)
            Assert.Equal(DialogResult.None, ed.DialogResult)

            ed.txtStationAliasName.Text = "P3"
            ed.btnOK.PerformClick()
            Assert.Equal(DialogResult.OK, ed.DialogResult)
            ' StnConfig carries the accepted values, including the alias.
            Assert.Equal({"Pack3", "Another line", "10.1.1.3", "P3"}, {ed.StnConfig.Name, ed.StnConfig.Description, ed.StnConfig.IPAddress, ed.StnConfig.StationAlias})
            Assert.Equal(3, driver.Captions.Count)
        End Using

        ' Editing: the station keeps its own address.
        Using ed As New frmEditStation(existing(0), existing)
            ed.Show()
            ed.btnOK.PerformClick()
            Assert.Equal(DialogResult.OK, ed.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub Options_TestsTheStrings_AsksAboutUntestedOnes_SavesOnOK_AndCancelKeepsThem()
        UiHost.PrepareSettings()
        Dim good As String = StandIn.ConnectionString()
        ' The password is replaced, so this string fails to log in.
        Dim bad As String = good.Replace(StandIn.Password, "wrong")
        App.Configuration.CabineTRACKDbConnStr = good
        App.Configuration.RFIDExportDbConnStr = ""
        App.Configuration.SnapshotSrcConnStr = ""
        App.Configuration.SnapshotDstConnStr = ""
        Using driver As New DialogDriver, options As New frmOptions
            ' The boxes are answered in order: the successful test, the failed test, a No to the
            ' first OK's prompt and a Yes to the second.
            driver.ExpectMessageBox(DialogResult.OK).ExpectMessageBox(DialogResult.OK).ExpectMessageBox(DialogResult.No).ExpectMessageBox(DialogResult.Yes)
            options.Show()
            ' Selecting the database node shows the panel that holds the connection strings.
            options.tvwOptions.SelectedNode = options.tvwOptions.Nodes("nodDatabase")
            Assert.Equal(good, options.txtCabineTRACKDbConnStr.Text)
            options.txtRFIDExportDbConnStr.Text = good
            options.btnTestRFIDExportDbConnStr.PerformClick()
            options.txtSnapshotSrcConnStr.Text = bad
            options.btnTestSnapshotSrcConnStr.PerformClick()

            ' Answering No keeps the dialog open, with the database node and panel showing, as the
            ' next assertions check.
            options.btnOK.PerformClick()
            Assert.True(options.Visible)
            Assert.Equal("nodDatabase", options.tvwOptions.SelectedNode.Name)
            Assert.True(options.pnlDatabase.Visible)
            options.btnOK.PerformClick()
            Assert.Equal({"Utility", "Database Connection Test Failed", "CabineTRACK Utility", "CabineTRACK Utility"}, driver.Captions)
            Assert.False(options.Visible)
        End Using
        ' The failing string is still saved once OK is confirmed, both in memory and in the
        ' settings file. The destination string is never filled in and stays empty.
        Assert.Equal({good, bad, ""}, {App.Configuration.RFIDExportDbConnStr, App.Configuration.SnapshotSrcConnStr, App.Configuration.SnapshotDstConnStr})
        Assert.Contains("Password=wrong", IO.File.ReadAllText(UiHost.SettingsFile))

        Using options As New frmOptions
            options.Show()
            options.txtSnapshotDstConnStr.Text = good
            ' Cancel must drop the destination string typed here, so the saved value stays empty.
            options.btnCancel.PerformClick()
        End Using
        Assert.Equal("", App.Configuration.SnapshotDstConnStr)
    End Sub
End Class
