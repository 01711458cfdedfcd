' Part of a stand-in for SQL Server used to run and test GalaxyTrack (not the real server).
Namespace SqlServerStandIn

    ''' <summary>Command line: --port N --user U --password P [--data FILE]; runs until killed.</summary>
    Public Module Program
        Public Sub Main(ByVal args As String())
            Dim port As Integer = 14330, user As String = "galaxy", password As String = "secret", dataFile As String = Nothing
            Dim i As Integer = 0
            While i < args.Length - 1
                Select Case args(i).ToLowerInvariant()
                    Case "--port" : port = Integer.Parse(args(i + 1))
                    Case "--user" : user = args(i + 1)
                    Case "--password" : password = args(i + 1)
                    Case "--data" : dataFile = args(i + 1)
                    Case Else : Throw New ArgumentException("Unknown option " & args(i))
                End Select
                i += 2
            End While
            If i < args.Length Then Throw New ArgumentException("Missing value for " & args(i))
            Dim server As New TdsServer(port, user, password)
            If dataFile IsNot Nothing Then server.Data.Load(dataFile)
            server.Start()
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & server.Port)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub
    End Module

End Namespace
