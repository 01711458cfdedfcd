' Runs the main monitoring window. It shows one grid row per station: name, description and IP in
' cells 0 to 2, the local connection in cell 3, and the enabled, running and reader state in cells
' 4 to 6. On load it restores the saved window state, opens the database and starts a
' ServiceMonitor on the core service. When that service reports Running, a CoreUIControl is
' created, and its connection and station-change events drive the grid updates; they are always
' moved onto the UI thread with BeginInvoke first. Updates find rows by the IP in cell 2, while
' ordering finds rows by the name in cell 0, following a comma-separated list in the
' configuration. On close, the window state is saved before the handlers are removed, the worker
' objects are shut down and the database is closed.
Imports GalaxyTrackHostLibrary
Imports System.ServiceProcess
Imports RenleTro
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.GalaxyTrack.Toter
Imports AppStartup
Imports AppSupport

Namespace GalaxyTrack_UI
Public Class frmMain

    ''' <summary>
    ''' The service name builds the ServiceMonitor, filters its status events in GT_SvcStatusChanged
    ''' and prefixes the service label text on the status strip.
    ''' </summary>
    Const GT_SVCNAME As String = "GalaxyTrack Core"

    ''' <summary>
    ''' This backing field lets the MinimizeToSysTray setter act only when the value really changes.
    ''' </summary>
    Private mMinimizeToSysTray As Boolean = False
    Private mSysTray_Mgr As MinToSysTrayMgr
    Private mDbMgr As DBManager
    Private mTmpStnCfgList As List(Of StationMaster)
    Private mSvcMon As ServiceMonitor
    ''' <summary>
    ''' Stays Nothing until the service first reports Running; a fresh instance is created on each
    ''' Running notification.
    ''' </summary>
    Private mCoreUIHandler As CoreUIControl

#Region "Methods"

    ''' <summary>
    ''' The tray manager must exist before RestoreWindowState, because the MinimizeToSysTray setter
    ''' pushes its value into it; Refresh paints the window before Init opens the database.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        '  Clear the status screen.
        dgvStationStatus.Rows.Clear()

        mSysTray_Mgr = New MinToSysTrayMgr(Me, False)

        RestoreWindowState()
        ' Setting Checked raises CheckedChanged, which writes the same value back to
        ' KeepWindowOnTop; the setter's equality guard makes that a no-op.
        chkKeepWindowOnTop.Checked = TopMost
        chkMinimizeToSysTray.Checked = If(mSysTray_Mgr IsNot Nothing, mSysTray_Mgr.Enabled, False)

        Me.Refresh()

        Init()

    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' The window state is written to the configuration first, and then Cleanup detaches the
    ''' handlers, stops the workers and closes the database.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)

        SaveWindowState()
        Cleanup()

    End Sub

    ''' <summary>
    ''' Wraps TopMost. The setter syncs the checkbox, whose CheckedChanged handler sets this
    ''' property again, and the inequality check stops that from looping.
    ''' </summary>
    Protected Property KeepWindowOnTop As Boolean
        Get
            Return MyBase.TopMost
        End Get
        Set(value As Boolean)
            If value <> MyBase.TopMost Then
                MyBase.TopMost = value
                chkKeepWindowOnTop.Checked = MyBase.TopMost
            End If
        End Set
    End Property

    Protected Property MinimizeToSysTray As Boolean
        Get
            Return mMinimizeToSysTray
        End Get
        Set(value As Boolean)
            If value <> mMinimizeToSysTray Then
                mMinimizeToSysTray = value

                If mSysTray_Mgr IsNot Nothing Then mSysTray_Mgr.Enabled = mMinimizeToSysTray

                ' The checkbox callback re-enters the setter with an equal value and returns at
                ' once.
                chkMinimizeToSysTray.Checked = Me.MinimizeToSysTray

            End If
        End Set
    End Property

#End Region

#Region "Event Handlers"

    Private Sub mnuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shows Edit Stations modally, then reorders the grid if the view order changed, and reloads
    ''' the stations only if the configuration changed while a core connection object exists.
    ''' </summary>
    Private Sub mnuToolsEditStations_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolsEditStations.Click

        Dim EditStnForm As New frmEditStations
        Dim StnList As List(Of StationInfo)

        Using EditStnForm

            EditStnForm.ShowDialog()

            If EditStnForm.StnViewOrderChanged = True Then ApplyStnOrder()

            If EditStnForm.StnConfigChanged = True AndAlso mCoreUIHandler IsNot Nothing Then

                '  This is a bit of a hack because the CoreUIControl is
                '  only supposed to call the StationChanged callback when
                '  there is a "real" detection of an event.  In this case,
                '  we consider the configuration of stations changed in the
                '  middle of the list since there is some possibility
                '  that the sorted order will change.

                mCoreUIHandler.UpdateStationList()
                ' Each station goes through UpdateStationConfig, which refreshes the row with the
                ' same IP or appends a new one.
                StnList = mCoreUIHandler.GetAllStations

                For Each Stn As StationInfo In StnList
                    UpdateStationConfig(Stn)
                Next


            End If
        End Using

    End Sub

    Private Sub mnuToolsOptions_Click(sender As System.Object, e As System.EventArgs) Handles mnuToolsOptions.Click
        Dim optionsForm As New frmOptions

        Using optionsForm
            optionsForm.ShowDialog()
        End Using
    End Sub

    Private Sub mnuHelpAbout_Click(sender As System.Object, e As System.EventArgs) Handles mnuHelpAbout.Click
        RenleTro.Windows.Forms.AboutBox.Show()
    End Sub

    Private Sub chkKeepWindowOnTop_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkKeepWindowOnTop.CheckedChanged
        Me.KeepWindowOnTop = chkKeepWindowOnTop.Checked
    End Sub

    Private Sub chkMinimizeToSysTray_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkMinimizeToSysTray.CheckedChanged
        Me.MinimizeToSysTray = chkMinimizeToSysTray.Checked
    End Sub

    ''' <summary>
    ''' Station callback, which may arrive off the UI thread. Added and Updated both go through
    ''' UpdateStationConfig, so a repeated Added only refreshes the existing row.
    ''' LocalConnectionChanged touches cells 3 to 6, ReadStatusChanged only cells 4 to 6, and any
    ''' exception is logged rather than rethrown.
    ''' </summary>
    Private Sub StationStatusChanged(ByVal eventType As StationEventType, ByVal stn As StationInfo)

        Try

            If Me.InvokeRequired Then

                ' BeginInvoke does not wait; the same call runs again later on the UI thread with
                ' the same arguments, in posting order.
                Me.BeginInvoke(New StationChangedDelegate(AddressOf StationStatusChanged), eventType, stn)

            Else

                Select Case eventType
                    Case StationEventType.Added
                        UpdateStationConfig(stn)
                    Case StationEventType.LocalConnectionChanged
                        UpdateStationOnlineStatus(stn)
                    Case StationEventType.Updated
                        UpdateStationConfig(stn)
                    Case StationEventType.Removed
                        RemoveStation(stn)
                    Case StationEventType.ReadStatusChanged
                        UpdateStationHeartbeat(stn)
                End Select
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "frmMain.StationStatusChanged: {0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The database label reflects whether the open succeeded. The service label starts as
    ''' Disconnected and turns Connected only when the core connection reports it.
    ''' </summary>
    Private Sub Init()

        '-Clear the log file.
        AppLogger.Clear()
        '-Output version number on startup.
        AppLogger.LogMsgUncond(LogLevel.Normal, "{0} Version:{1}({2})", {My.Application.Info.Title, My.Application.Info.Version, IIf(StartupApplication.Is64BitProcess(), "****Debug Level****", "****Normal Level****")})

        mDbMgr = DBManager.GetInstance
        mDbMgr.OpenDatabase(ConnectionStrings.GetConnectionString(), 5)

        SetStatusLabel(Me.tsslDatabaseStatus, "Database", mDbMgr.IsOpen)
        SetServiceStatusLabel(Me.tsslHostServiceStatus, GT_SVCNAME, False)

        mSvcMon = New ServiceMonitor(GT_SVCNAME)

        ' The handler is attached before Start so that status changes raised once monitoring
        ' begins reach the form.
        AddHandler mSvcMon.StatusChanged, AddressOf GT_SvcStatusChanged

        mSvcMon.Start()

    End Sub

    Private Sub Cleanup()

        If mCoreUIHandler IsNot Nothing Then
            ' StationChanged is reached through the type name, not an instance, so without this
            ' the form's handler would stay attached after the form closes.
            RemoveHandler CoreUICallbackHandler.StationChanged, AddressOf StationStatusChanged
        End If

        AppLogger.LogMsgUncond(LogLevel.Normal, "{0} Shutting Down.", {My.Application.Info.Title})

        ' One 5000 wait covers both workers; mCoreUIHandler is still Nothing here if the service
        ' never reported Running.
        ThreadManager.ShutdownThreads(5000, mCoreUIHandler, mSvcMon)

        If mDbMgr IsNot Nothing Then
            mDbMgr.CloseDatabase()
        End If

    End Sub

    ''' <summary>
    ''' The new row is filled and appended, then ApplyStnOrder moves it to its configured position
    ''' when its name is in the view order list.
    ''' </summary>
    Private Sub AddStation(ByVal stn As StationInfo)
        Dim newRow As New DataGridViewRow

        newRow.CreateCells(dgvStationStatus)

        Me.SuspendLayout()

        UpdateStationInfoInRow(newRow, stn)

        dgvStationStatus.Rows.Add(newRow)

        ApplyStnOrder()
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' The IP is the row key. A station whose name changes but whose IP stays the same is updated
    ''' in place, while a station with an unseen IP gets a new row.
    ''' </summary>
    Private Sub UpdateStationConfig(ByVal stn As StationInfo)
        Dim stnRow As DataGridViewRow = GetRowForStationIP(stn.IPAddress)

        If stnRow IsNot Nothing Then
            UpdateStationInfoInRow(stnRow, stn)
        Else
            AddStation(stn)
        End If

    End Sub

    ''' <summary>
    ''' The current cell is released before removal, for the same reason as in ApplyStnOrder.
    ''' </summary>
    Private Sub RemoveStation(ByVal stn As StationInfo)
        Dim stnRow As DataGridViewRow = GetRowForStationIP(stn.IPAddress)

        If stnRow IsNot Nothing Then
            dgvStationStatus.CurrentCell = Nothing
            dgvStationStatus.Rows.Remove(stnRow)
        End If

    End Sub

    ''' <summary>
    ''' Only cells 4 to 6 change; the online cell 3 is left as it is.
    ''' </summary>
    Private Sub UpdateStationHeartbeat(ByVal stn As StationInfo)
        Dim stnRow As DataGridViewRow = GetRowForStationIP(stn.IPAddress)

        If stnRow IsNot Nothing Then
            UpdateStationStatusInRow(stnRow, stn.StnStatus)
        End If

    End Sub

    ''' <summary>
    ''' An offline station has its status cells greyed and blanked instead of showing its last known
    ''' state.
    ''' </summary>
    Private Sub UpdateStationOnlineStatus(ByVal stn As StationInfo)
        Dim stnRow As DataGridViewRow = GetRowForStationIP(stn.IPAddress)

        If stnRow IsNot Nothing Then
            UpdateStationOnlineCols(stnRow, stn.IsOnLine)

            If stn.IsOnLine Then
                UpdateStationStatusInRow(stnRow, stn.StnStatus)
            Else
                SetStnStatusOffline(stnRow)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Full row refresh: configuration cells from StnMaster, the online cell, then either the live
    ''' status or the grey offline cells.
    ''' </summary>
    Private Sub UpdateStationInfoInRow(ByVal stnRow As DataGridViewRow, ByVal stn As StationInfo)

        UpdateStationConfigCols(stnRow, stn.StnMaster)
        UpdateStationOnlineCols(stnRow, stn.IsOnLine)

        If stn.IsOnLine Then
            UpdateStationStatusInRow(stnRow, stn.StnStatus)
        Else
            SetStnStatusOffline(stnRow)
        End If
    End Sub

    ''' <summary>
    ''' When StnMaster is Nothing the name, description and IP cells are left untouched. A new row
    ''' then has an empty IP cell, which GetRowForStationIP compares against.
    ''' </summary>
    Private Sub UpdateStationConfigCols(ByVal stnRow As DataGridViewRow, ByVal Stn As StationMaster)

        If Stn IsNot Nothing Then
            Me.SuspendLayout()

            stnRow.Tag = Stn.Name
            stnRow.Cells(0).Value = Stn.Name

            ' An aliased station is marked by a black name cell with a tooltip naming the alias; a
            ' non-aliased station restores the default colours and clears the tooltip.
            If Not String.IsNullOrEmpty(Stn.StationAlias) Then
                stnRow.Cells(0).Style.BackColor = Color.Black
                stnRow.Cells(0).Style.ForeColor = Color.White
                stnRow.Cells(0).ToolTipText = "Alias to->" + Stn.StationAlias
            Else
                stnRow.Cells(0).Style.BackColor = Color.White
                stnRow.Cells(0).Style.ForeColor = Color.Black
                stnRow.Cells(0).ToolTipText = Nothing
            End If

            stnRow.Cells(1).Value = Stn.Description
            stnRow.Cells(2).Value = Stn.IPAddress

            Me.ResumeLayout()
        End If
    End Sub

    ''' <summary>
    ''' Cell 3 shows the local connection: green for Online, red for Offline.
    ''' </summary>
    Private Sub UpdateStationOnlineCols(ByVal stnRow As DataGridViewRow, ByVal isOnline As Boolean)
        Me.SuspendLayout()

        If isOnline Then
            SetStatusCell(stnRow.Cells(3), "Online", Color.Black, Color.LimeGreen)
        Else
            SetStatusCell(stnRow.Cells(3), "Offline", Color.White, Color.Red)
        End If

        Me.ResumeLayout()
    End Sub


    ''' <summary>
    ''' A Nothing status is replaced by a default StationStatus, so the cells show whatever a
    ''' default instance reports. Cell 4 is enabled, 5 is running and 6 is the reader.
    ''' </summary>
    Private Sub UpdateStationStatusInRow(ByVal stnRow As DataGridViewRow, ByVal STATUS As StationStatus)

        Me.SuspendLayout()

        If STATUS Is Nothing Then STATUS = New StationStatus

        If STATUS.IsEnabled() Then
            SetStatusCell(stnRow.Cells(4), "Enabled", Color.Black, Color.LimeGreen)
        Else
            SetStatusCell(stnRow.Cells(4), "Disabled", Color.White, Color.Red)
        End If

        If STATUS.IsRunning() Then
            SetStatusCell(stnRow.Cells(5), "Running", Color.Black, Color.LimeGreen)
        Else
            SetStatusCell(stnRow.Cells(5), "Stopped", Color.White, Color.Red)
        End If

        If STATUS.ReaderIsOnline Then
            SetStatusCell(stnRow.Cells(6), "Online", Color.Black, Color.LimeGreen)
        Else
            SetStatusCell(stnRow.Cells(6), "Offline", Color.White, Color.Red)
        End If

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Nothing as the text blanks the cell, and light grey marks it as unknown.
    ''' </summary>
    Private Sub SetStnStatusOffline(ByVal stnRow As DataGridViewRow)

        Me.SuspendLayout()

        SetStatusCell(stnRow.Cells(4), Nothing, Color.Black, Color.LightGray)
        SetStatusCell(stnRow.Cells(5), Nothing, Color.Black, Color.LightGray)
        SetStatusCell(stnRow.Cells(6), Nothing, Color.Black, Color.LightGray)

        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Writes the value and colours into the cell's own Style, which overrides the grid defaults
    ''' for that cell only.
    ''' </summary>
    Private Shared Sub SetStatusCell(ByVal statusCell As DataGridViewCell, ByVal Text As String, ByVal TextColor As Color, ByVal BackColor As Color)

        statusCell.Value = Text
        statusCell.Style.ForeColor = TextColor
        statusCell.Style.BackColor = BackColor

    End Sub

    ''' <summary>
    ''' Only GT_SVCNAME is handled. The decision reads mSvcMon.CurrentStatus at the time the UI
    ''' thread runs, not the newStatus that was passed in.
    ''' </summary>
    Private Sub GT_SvcStatusChanged(ByVal SvcName As String, ByVal newStatus As ServiceControllerStatus)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New ServiceMonitor.StatusChangedDelegate(AddressOf GT_SvcStatusChanged), SvcName, newStatus)
            Exit Sub
        End If


        Select Case SvcName
            Case GT_SVCNAME
                If mSvcMon.CurrentStatus = ServiceControllerStatus.Running Then

                    ' The label is not changed here; it turns Connected when this control raises
                    ' ConnectionStatusChanged with True.
                    mCoreUIHandler = New CoreUIControl(App.Configuration.CoreEndpointName)

                    AddHandler mCoreUIHandler.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
                    AddHandler CoreUICallbackHandler.StationChanged, AddressOf StationStatusChanged

                    mCoreUIHandler.Start()

                Else

                    If mCoreUIHandler IsNot Nothing Then
                        RemoveHandler mCoreUIHandler.ConnectionStatusChanged, AddressOf ConnectionStatusChanged
                        RemoveHandler CoreUICallbackHandler.StationChanged, AddressOf StationStatusChanged
                    End If

                    ' The core control gets 1000 to stop; the label goes red at once, whatever the
                    ' last connection report was.
                    ThreadManager.ShutdownThreads(1000, mCoreUIHandler)

                    SetServiceStatusLabel(tsslHostServiceStatus, GT_SVCNAME, False)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Does nothing while no core connection object exists.
    ''' </summary>
    Private Sub mnuToolsForceDatabaseUpdate_Click(sender As System.Object, e As System.EventArgs) Handles ForceDatabaseUpdateToolStripMenuItem.Click

        ' As after Edit Stations: the Core reloads its list and its events bring the changes.
        If mCoreUIHandler IsNot Nothing Then
            mCoreUIHandler.UpdateStationList()
            For Each Stn As StationInfo In mCoreUIHandler.GetAllStations
                UpdateStationConfig(Stn)
            Next
        End If

    End Sub

    ''' <summary>
    ''' On connect, the whole station list is pulled and merged by IP. On disconnect, only the label
    ''' changes and the grid rows keep their last values.
    ''' </summary>
    Private Sub ConnectionStatusChanged(ByVal sender As Object, isConnected As Boolean)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New CoreUIControl.ConnectionStatusChangedDelegate(AddressOf ConnectionStatusChanged), sender, isConnected)
            Exit Sub
        End If

        SetServiceStatusLabel(tsslHostServiceStatus, GT_SVCNAME, isConnected)

        If isConnected = True Then
            Dim StnList As List(Of StationInfo) = mCoreUIHandler.GetAllStations

            For Each Stn As StationInfo In StnList
                UpdateStationConfig(Stn)
            Next

        End If
    End Sub


#End Region

#Region "Status Functions"
    Private Sub ApplyStnOrder()

        Me.SuspendLayout()

        ' Empty entries are dropped and names are not trimmed. For example, "B,,A" gives [B, A],
        ' and " A" would never match a row named "A".
        Dim viewOrderList As New List(Of String)(App.Configuration.StationViewOrder.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        Dim insertIndex As Integer = 0
        ' Under Mono, removing the current cell's row while the grid shows no whole row (a small
        ' window) makes the grid scroll from row -1 and throw, so the current cell is let go first.
        dgvStationStatus.CurrentCell = Nothing

        For rowInd As Integer = 0 To viewOrderList.Count - 1
            Dim stnName As String = viewOrderList.Item(rowInd)

            Dim curRow As DataGridViewRow = GetRowForStation(stnName)

            ' Listed rows move to the front in list order, while unlisted rows keep their relative
            ' order after them. Rows [C, A, B] with order "B,A" give [B, C, A] and then [B, A, C].
            If curRow IsNot Nothing Then
                dgvStationStatus.Rows.Remove(curRow)
                dgvStationStatus.Rows.Insert(insertIndex, curRow)
                insertIndex += 1
            End If
        Next

        ' Column widths are fitted to the content after the reorder.
        dgvStationStatus.AutoResizeColumns()

        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Unlike GetRowForStation, this trims both the cell text and the name before comparing; it
    ''' returns -1 when no row matches.
    ''' </summary>
    Private Function GetRowIndexForStation(ByVal stationName As String) As Integer
        For index As Integer = 0 To dgvStationStatus.Rows.Count - 1
            If dgvStationStatus.Rows(index).Cells(0).Value.ToString.Trim = stationName.Trim Then
                Return index
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Exact, case-sensitive comparison with the cell 0 text; the first matching row wins, and the
    ''' result is Nothing when none matches.
    ''' </summary>
    Private Function GetRowForStation(ByVal stationName As String) As DataGridViewRow

        For Each stnRow As DataGridViewRow In dgvStationStatus.Rows

            If stnRow.Cells(0).Value.ToString = stationName Then
                Return stnRow
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Every update path keys on this function. It compares the exact text of cell 2, and the first
    ''' match wins.
    ''' </summary>
    Private Function GetRowForStationIP(ByVal stationIP As String) As DataGridViewRow

        For Each stnRow As DataGridViewRow In dgvStationStatus.Rows

            If stnRow.Cells(2).Value.ToString = stationIP Then
                Return stnRow
            End If

        Next

        Return Nothing

    End Function


    ''' <summary>
    ''' On connect, the tooltip is cleared and AutoToolTip is enabled, so ToolStripItem shows the
    ''' label text as the tooltip. Refresh repaints at once, including during OnLoad.
    ''' </summary>
    Private Sub SetStatusLabel(ByVal statusLabel As ToolStripStatusLabel,
                               ByVal name As String, ByVal connected As Boolean)

        Me.SuspendLayout()

        If connected Then
            statusLabel.Text = name + ": Connected"
            statusLabel.ForeColor = Color.Black
            statusLabel.BackColor = Color.LimeGreen
            statusLabel.ToolTipText = Nothing
            statusLabel.AutoToolTip = True
        Else
            statusLabel.Text = name + ": Disconnected"
            statusLabel.ForeColor = Color.White
            statusLabel.BackColor = Color.Red

            ' Only this variant sets a restart hint. SetServiceStatusLabel leaves any existing
            ' tooltip in place on disconnect.
            statusLabel.ToolTipText = "Could not start " + name + ". Please try restarting the application."

            statusLabel.AutoToolTip = False

        End If

        Me.ResumeLayout()

        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Called with False at startup and when the service stops, and with the connection flag from
    ''' ConnectionStatusChanged.
    ''' </summary>
    Private Sub SetServiceStatusLabel(ByVal statusLabel As ToolStripStatusLabel,
                                      ByVal name As String, ByVal connected As Boolean)

        Me.SuspendLayout()

        If connected Then
            statusLabel.Text = name + ": Connected"
            statusLabel.ForeColor = Color.Black
            statusLabel.BackColor = Color.LimeGreen
            statusLabel.ToolTipText = Nothing
            statusLabel.AutoToolTip = True
        Else
            statusLabel.Text = name + ": Disconnected"
            statusLabel.ForeColor = Color.White
            statusLabel.BackColor = Color.Red
            statusLabel.AutoToolTip = False

        End If

        Me.ResumeLayout()

        Me.Refresh()
    End Sub

#End Region

#Region "Window State"
    ''' <summary>
    ''' When the window is maximized or minimized, RestoreBounds holds its normal-state bounds, so
    ''' the next restore reopens at a usable size.
    ''' </summary>
    Protected Sub SaveWindowState()
        If Me.WindowState = FormWindowState.Normal Then
            App.Configuration.Bounds = Me.Bounds
        Else
            App.Configuration.Bounds = Me.RestoreBounds
        End If

        App.Configuration.WindowState = Me.WindowState
        App.Configuration.KeepWindowOnTop = KeepWindowOnTop
        App.Configuration.MinimizeToSysTray = MinimizeToSysTray

        App.Configuration.Write()
    End Sub

    ''' <summary>
    ''' Empty bounds leave the designer's bounds in place. Bounds are set before WindowState, so a
    ''' maximized window un-maximizes to the saved size, and the two property setters also sync
    ''' their checkboxes and the tray manager.
    ''' </summary>
    Protected Sub RestoreWindowState()
        If Not App.Configuration.Bounds.IsEmpty Then
            Me.Bounds = App.Configuration.Bounds
        End If

        Me.WindowState = App.Configuration.WindowState
        KeepWindowOnTop = App.Configuration.KeepWindowOnTop
        MinimizeToSysTray = App.Configuration.MinimizeToSysTray

    End Sub
#End Region

End Class
End Namespace
