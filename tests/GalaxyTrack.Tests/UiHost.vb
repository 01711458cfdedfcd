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
