Imports SqlServerStandIn

' Tests share process-wide state (the settings, the logger, the stand-in's tables): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One stand-in SQL Server for the whole test run, with the Core's settings pointed at it.
''' </summary>
Friend Module StandIn
    Friend Const User As String = "galaxy"
    Friend Const Password As String = "test-password"
    Friend Const ToterCatalog As String = "06501"
    Friend ReadOnly Server As TdsServer = StartServer()

    Private Function StartServer() As TdsServer
        RenleTro.Logger.Logger.LogFile = IO.Path.Combine(IO.Path.GetTempPath(), "GalaxyTrack.Tests.log")
        Dim s As New TdsServer(0, User, Password)
        s.Start()
        s.Data.Load(WriteData("[" & ToterCatalog & ".ShopOrders]" & vbLf & "ShopOrderNbr"))
        With GalaxyTrack_Core.App.Configuration
            .SQLDataSource = "127.0.0.1," & s.Port
            .SQLIntegratedSecurity = False
            .SQLUser = User
            .SQLPassword = Password
            .ToterDataSource = .SQLDataSource
            .ToterInitialCatalog = ToterCatalog
            .ToterIntegratedSecurity = False
            .ToterUser = User
            .ToterPassword = Password
        End With
        Return s
    End Function

    Friend Function ConnectionString(Optional ByVal Port As Integer = 0) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=GalaxyTrack;User ID={1};Password={2}", If(Port = 0, Server.Port, Port), User, Password)
    End Function

    ''' <summary>
    ''' A loopback port that nothing listens on (a database that is down, or a port for a host).
    ''' </summary>
    Friend Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Empties every table, then loads the data file text given (the stand-in's format).
    ''' </summary>
    Friend Sub Reset(Optional ByVal Data As String = Nothing)
        For Each t As String In {"Stations", "EventLog", "TagObservationLog"}
            Rows(t).Clear()
        Next
        Rows("ShopOrders", ToterCatalog).Clear()
        If Data IsNot Nothing Then Server.Data.Load(WriteData(Data))
    End Sub

    Friend Function Rows(ByVal Table As String, Optional ByVal Catalog As String = "GalaxyTrack") As List(Of Dictionary(Of String, Object))
        Return Server.Data.Rows(Catalog, Table)
    End Function

    Private Function WriteData(ByVal Text As String) As String
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, Text)
        Return file
    End Function

    ''' <summary>
    ''' Points the Core's GalaxyTrack database setting at a dead port while Action runs.
    ''' </summary>
    Friend Sub WithDatabaseDown(ByVal Action As Action)
        Dim saved As String = GalaxyTrack_Core.App.Configuration.SQLDataSource
        GalaxyTrack_Core.App.Configuration.SQLDataSource = "127.0.0.1," & FreePort()
        Try
            Action()
        Finally
            GalaxyTrack_Core.App.Configuration.SQLDataSource = saved
        End Try
    End Sub
End Module
