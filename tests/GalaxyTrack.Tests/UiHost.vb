Imports GalaxyTrack_UI
Imports Westwind.Utilities.Configuration

''' <summary>
''' The UI's settings pointed at the stand-in SQL Server and saved to a file of the test run's own,
''' and the UI's log file moved there too, so that tests leave the machine's UI settings alone.
''' </summary>
Friend Module UiHost
    Friend ReadOnly SettingsFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "GalaxyTrack.Tests.UI." & Guid.NewGuid().ToString("N") & ".config")
    Private Prepared As Boolean

    Friend Sub PrepareSettings()
        If Prepared Then Return
        Prepared = True
        ' Forms would give the test thread WinForms' synchronization context, on which Mono's HTTP client
        ' (a station's calls) waits for continuations that a blocked test thread never runs.
        Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        Dim port As Integer = StandIn.Server.Port
        CType(App.Configuration.Provider, ConfigurationFileConfigurationProvider(Of StationConfiguration)).ConfigurationFile = SettingsFile
        With App.Configuration
            .SQLDataSource = "127.0.0.1," & port
            .SQLInitialCatalog = "GalaxyTrack"
            .SQLIntegratedSecurity = False
            .SQLUser = StandIn.User
            .SQLPassword = StandIn.Password
        End With
        AppLogger.LogMsg(RenleTro.Logger.LogLevel.Trace, "")
        RenleTro.Logger.Logger.LogFile = IO.Path.Combine(IO.Path.GetTempPath(), "GalaxyTrack.Tests.log")
    End Sub

    ''' <summary>
    ''' Handles the window messages (BeginInvoke calls among them) until Condition holds.
    ''' </summary>
    Friend Sub PumpUntil(ByVal Condition As Func(Of Boolean), Optional ByVal TimeoutMs As Integer = 15000)
        Dim deadline As Date = Date.Now.AddMilliseconds(TimeoutMs)
        While Not Condition()
            If Date.Now > deadline Then Throw New TimeoutException("Condition not met in time.")
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Runs Action while the "GalaxyTrack Core" service counts as running: mono-service's lock file
    ''' names this (live) process. The Core itself is the one CoreHost runs in this process.
    ''' </summary>
    Friend Sub WithCoreRunning(ByVal Action As Action)
        Const lockFile As String = "/tmp/GalaxyTrackCore.exe.lock"
        IO.File.WriteAllText(lockFile, CStr(Process.GetCurrentProcess().Id))
        Try
            Action()
        Finally
            IO.File.Delete(lockFile)
        End Try
    End Sub

    Friend Function RowNames(ByVal Form As frmMain) As String()
        Return Form.dgvStationStatus.Rows.Cast(Of Windows.Forms.DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
    End Function

    Friend Function Cell(ByVal Form As frmMain, ByVal Station As String, ByVal Column As Integer) As Windows.Forms.DataGridViewCell
        Return Form.dgvStationStatus.Rows.Cast(Of Windows.Forms.DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = Station).Cells(Column)
    End Function

    ''' <summary>
    ''' Shows the main window as the program does, runs Action with it, then closes it.
    ''' </summary>
    Friend Sub WithMainWindow(ByVal Action As Action(Of frmMain))
        PrepareSettings()
        Dim form As New frmMain
        Try
            form.Show()
            Action(form)
        Finally
            form.Close()
            form.Dispose()
        End Try
    End Sub
End Module

''' <summary>
''' Answers the dialogs that the code under test opens, in order: each step waits until a form that it
''' picks out is showing, then acts on it. Message boxes are answered and their captions kept.
''' </summary>
Friend Class DialogDriver
    Implements IDisposable

    Private ReadOnly Steps As New List(Of KeyValuePair(Of Func(Of Windows.Forms.Form, Boolean), Action(Of Windows.Forms.Form)))
    Private NextStep As Integer
    Private WithEvents Ticker As New Windows.Forms.Timer With {.Interval = 50}
    Public ReadOnly Captions As New List(Of String)

    Public Function Expect(Of T As Windows.Forms.Form)(ByVal Act As Action(Of T)) As DialogDriver
        Return AddStep(Function(f) TypeOf f Is T, Sub(f) Act(CType(f, T)))
    End Function

    Public Function ExpectMessageBox(ByVal Answer As Windows.Forms.DialogResult) As DialogDriver
        Return AddStep(Function(f) f.GetType().Name.Contains("MessageBox"),
                       Sub(f)
                           Captions.Add(f.Text)
                           f.DialogResult = Answer
                       End Sub)
    End Function

    Private Function AddStep(ByVal Match As Func(Of Windows.Forms.Form, Boolean), ByVal Act As Action(Of Windows.Forms.Form)) As DialogDriver
        Steps.Add(New KeyValuePair(Of Func(Of Windows.Forms.Form, Boolean), Action(Of Windows.Forms.Form))(Match, Act))
        Ticker.Start()
        Return Me
    End Function

    Public ReadOnly Property Done As Boolean
        Get
            Return NextStep >= Steps.Count
        End Get
    End Property

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
            If Done Then
                ' A message box no step expects is closed, so that the test fails instead of hanging.
                If f.Visible AndAlso f.GetType().Name.Contains("MessageBox") Then
                    Captions.Add("unexpected: " & f.Text)
                    f.DialogResult = Windows.Forms.DialogResult.Cancel
                End If
                Continue For
            End If
            Dim current = Steps(NextStep)
            If f.Visible AndAlso current.Key(f) Then
                NextStep += 1
                ' Posted, not run here: Mono's timer does not tick again while a Tick handler runs,
                ' and the action may open the next dialog.
                f.BeginInvoke(current.Value, f)
                Return
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
