' Wraps stored procedures that read and change station configuration, read tag observations and
' mark them posted. Every method that touches the database opens its own connection through the
' inherited CreateOpenConnection and disposes it before returning, so calls share no connection or
' transaction. Except for the count query, each method catches any exception, writes it to Logger,
' raises OnNotifyDBComponentsOfLostConnection, and returns False or whatever list it has built so
' far. The RecordId that the read methods fill from the Id column is the key
' UpdateTagObservationPostDate takes to stamp a row as posted. The LogSQLCommand overloads append
' text to daily files under a DataLogs folder.
Imports RenleTro.Logger

Namespace GalaxyTrack_Core
Public Class DBManager
    Inherits RenleTro.Data.SqlConnectionManager

    Private benableLogging As Boolean = False

    ''' <summary>
    ''' Resolved once per instance to a DataLogs folder beside the file of the assembly holding this
    ''' class; LogSQLCommand creates the folder on first use.
    ''' </summary>
    Private ReadOnly logFolderPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "DataLogs")

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Get a list of configured stations.
    ''' </summary>
    Public Function GetStationList() As List(Of GalaxyTrackHostLibrary.StationConfig)
        ' Built before the Try, so a failure partway through returns the rows already read, or an
        ' empty list, rather than Nothing; callers cannot tell a failure from an empty table.
        Dim stations As New List(Of GalaxyTrackHostLibrary.StationConfig)

        Try
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_GetStationList"
                    cmd.CommandType = CommandType.StoredProcedure

                    Using sdr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Do While sdr.Read
                            Dim s As New GalaxyTrackHostLibrary.StationConfig
                            With s
                                .Name = CStr(Me.CheckNull(sdr.Item("Name"), ""))
                                .Description = CStr(Me.CheckNull(sdr.Item("Description"), ""))
                                .StationType = CStr(Me.CheckNull(sdr.Item("StationType"), ""))
                                ' StationAlias is given Nothing as its fallback, unlike the empty
                                ' string used for the other three columns, so a null alias can
                                ' stay distinguishable from a blank one.
                                .StationAlias = CStr(Me.CheckNull(sdr.Item("StationAlias"), Nothing))
                            End With
                            stations.Add(s)
                        Loop
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "GetStationList:  {0}", ex)
            ' Raised for any exception, including a bad column value, not only for a dropped
            ' connection.
            OnNotifyDBComponentsOfLostConnection()
        End Try
        Return stations
    End Function

    ''' <summary>
    ''' Writes one event through the procedure; the caller's Timestamp is passed as given rather
    ''' than the current time.
    ''' </summary>
    Public Function LogEvent(Timestamp As Date, Level As String, Message As String) As Boolean
        Try
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_LogEvent"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add(Me.CreateParameter("Timestamp", Timestamp))
                    cmd.Parameters.Add(Me.CreateStringParameter("@logLevel", Level))
                    cmd.Parameters.Add(Me.CreateStringParameter("@message", Message))
                    ' True only when the procedure reports exactly one affected row; zero or
                    ' several rows both give False.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "LogEvent:  {0}", ex)
            OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function

    Public Function UpdateStation(StnInfo As GalaxyTrackHostLibrary.StationConfig) As Boolean
        Try
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_UpdateStation"
                    cmd.CommandType = CommandType.StoredProcedure
                    ' Name identifies which station row to change; with
                    ' CommandType.StoredProcedure SqlClient binds parameters by name, so the order
                    ' here can differ from AddNewStation.
                    cmd.Parameters.Add(Me.CreateStringParameter("Description", StnInfo.Description, 0, True))
                    cmd.Parameters.Add(Me.CreateStringParameter("StationType", StnInfo.StationType.ToString, 0, True))
                    cmd.Parameters.Add(Me.CreateStringParameter("StationAlias", StnInfo.StationAlias, 0, True))
                    cmd.Parameters.Add(Me.CreateStringParameter("Name", StnInfo.Name, 0, True))
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "UpdateStation:  {0}", ex)
            OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function

    Public Function AddStation(StnInfo As GalaxyTrackHostLibrary.StationConfig, SeqNum As Integer) As Boolean
        ' Delegates to AddNewStation and returns its result unchanged.
        If Me.AddNewStation(StnInfo) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Delete a station from the database.
    ''' </summary>
    Public Function DeleteStation(Name As String) As Boolean
        Try
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_DeleteStation"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add(Me.CreateStringParameter("Name", Name, 0, True))
                    ' A report of zero affected rows, such as when no station has that Name,
                    ' returns False just as an error does.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "DeleteStation:  {0}", ex)
            OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function

    Public Function GetUnPostedTagObservationCount() As Integer
        Dim ct As Integer = 0
        ' Unlike its neighbours this has no Try: a connection or query failure propagates to the
        ' caller and no lost-connection notification is raised.
        Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
            Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                cmd.CommandText = "GT_GetUnPostedTagObservationCount"
                cmd.CommandType = CommandType.StoredProcedure
                ' ExecuteScalar returns the first column of the first row, or Nothing when there
                ' are no rows; 0 is the fallback handed to CheckNull for that case or a DBNull.
                ct = CInt(Me.CheckNull(cmd.ExecuteScalar, 0))
            End Using
        End Using
        Return ct
    End Function
    ''' <summary>
    ''' Get a list of unposted tag observations from the database.
    ''' </summary>
    ''' <param name="NumTransactions">Limit the number of rows returned.</param>
    ''' <param name="UnpostedList">Upon successful return a list of unposted tag observations.</param>
    ''' <returns>True if the list was returned and holds at least one observation.</returns>
    Public Function GetUnpostedTagObservations(ByVal NumTransactions As Integer, ByRef UnpostedList As List(Of RenleTro.GalaxyTrack.Toter.TagObservation)) As Boolean
        Try
            ' Assigned before any query so the caller's variable is a fresh list even when the
            ' method fails; on failure it may hold the rows read before the exception.
            UnpostedList = New List(Of RenleTro.GalaxyTrack.Toter.TagObservation)
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_GetUnpostedTagObservations"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add(Me.CreateParameter("@numTransactions", NumTransactions))
                    Using sdr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        Do While sdr.Read
                            Dim t As New RenleTro.GalaxyTrack.Toter.TagObservation
                            With t
                                .RecordId = CLng(Me.CheckNull(sdr.Item("Id"), 0))
                                ' CDate of Nothing is Date.MinValue, so if CheckNull returns its
                                ' fallback a null Timestamp becomes that minimum date rather than
                                ' an error.
                                .Timestamp = CDate(Me.CheckNull(sdr.Item("Timestamp"), Nothing))
                                .ReaderName = CStr(Me.CheckNull(sdr.Item("ReaderName"), Nothing))
                                .StationName = CStr(Me.CheckNull(sdr.Item("StationName"), Nothing))
                                .ReaderId = CInt(Me.CheckNull(sdr.Item("ReaderId"), 0))
                                .Antenna = CInt(Me.CheckNull(sdr.Item("Antenna"), 0))
                                ' Rssi alone is converted without CheckNull, so a DBNull there
                                ' makes CInt throw and the whole call returns False.
                                .Rssi = CInt(sdr.Item("Rssi"))
                                .ErrorCode = CInt(Me.CheckNull(sdr.Item("ErrorCode"), 0))
                                .Code1 = CStr(Me.CheckNull(sdr.Item("Tag"), Nothing))
                            End With
                            UnpostedList.Add(t)
                        Loop
                    End Using
                End Using
            End Using
            ' Zero rows yields False just as a failure does, so False alone does not mean the
            ' database is unreachable.
            Return (UnpostedList Is Nothing) = False And UnpostedList.Count > 0
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "GetUnpostedTagObservations:  {0}", ex)
            Me.OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function

    Public Function GetNextUnpostedTagObservation(ByRef TagObs As RenleTro.GalaxyTrack.Toter.TagObservation) As Boolean
        Try
            ' Cleared first so the result hinges on whether a row was read: no row leaves TagObs
            ' Nothing and returns False.
            TagObs = Nothing

            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_GetNextUnpostedTagObservation"
                    cmd.CommandType = CommandType.StoredProcedure
                    Using sdr As SqlClient.SqlDataReader = cmd.ExecuteReader
                        ' Only the first row is consumed; any further rows the procedure returns
                        ' are ignored.
                        If sdr.Read Then
                            TagObs = New RenleTro.GalaxyTrack.Toter.TagObservation
                            With TagObs
                                .RecordId = CLng(Me.CheckNull(sdr.Item("Id"), 0))
                                .Timestamp = CDate(Me.CheckNull(sdr.Item("Timestamp"), Nothing))
                                .ReaderName = CStr(Me.CheckNull(sdr.Item("ReaderName"), Nothing))
                                ' StationName falls back to an empty string here but to Nothing in
                                ' GetUnpostedTagObservations, so the two readers can hand back
                                ' different values for the same null column.
                                .StationName = CStr(Me.CheckNull(sdr.Item("StationName"), ""))
                                .ReaderId = CInt(Me.CheckNull(sdr.Item("ReaderId"), 0))
                                .Antenna = CInt(Me.CheckNull(sdr.Item("Antenna"), 0))
                                .Rssi = CInt(sdr.Item("Rssi"))
                                .ErrorCode = CInt(Me.CheckNull(sdr.Item("ErrorCode"), 0))
                                .Code1 = CStr(Me.CheckNull(sdr.Item("Tag"), Nothing))
                            End With
                        End If
                    End Using
                End Using
            End Using
            Return (TagObs Is Nothing) = False
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "GetUnpostedTagObservations:  {0}", ex)
            Me.OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function

    Public Function UpdateTagObservationPostDate(RecordId As Long) As Boolean
        Try
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_UpdateTagObservationPostDate"
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The post date is this host's local clock at the moment of the call, not the
                    ' observation's Timestamp.
                    cmd.Parameters.Add(Me.CreateParameter("@dateToBePosted", Date.Now))
                    cmd.Parameters.Add(Me.CreateParameter("Id", RecordId))
                    ' True only when exactly one row is affected; an unknown RecordId gives False
                    ' without an exception.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "UpdateTagObservationPostDate:  {0}", ex)
            Me.OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function

#Region "Private Methods"
    ''' <summary>
    ''' Inserts one station and reports success only when exactly one row is affected; an exception
    ''' such as a constraint violation is logged and also gives False.
    ''' </summary>
    Private Function AddNewStation(StnInfo As GalaxyTrackHostLibrary.StationConfig) As Boolean
        Try
            Using myConn As SqlClient.SqlConnection = Me.CreateOpenConnection
                Using cmd As SqlClient.SqlCommand = myConn.CreateCommand
                    cmd.CommandText = "GT_AddNewStation"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add(Me.CreateStringParameter("Name", StnInfo.Name, 0, True))
                    cmd.Parameters.Add(Me.CreateStringParameter("Description", StnInfo.Description, 0, True))
                    cmd.Parameters.Add(Me.CreateStringParameter("StationType", StnInfo.StationType.ToString, 0, True))
                    cmd.Parameters.Add(Me.CreateStringParameter("StationAlias", StnInfo.StationAlias, 0, True))
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            End Using
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "AddNewStation:  {0}", ex)
            OnNotifyDBComponentsOfLostConnection()
        End Try
        Return False
    End Function
#End Region

#Region "Logging"
    Private Overloads Sub LogSQLCommand(obs As RenleTro.GalaxyTrack.Toter.TagObservation)
        ' Routes the observation's ToString text to the file named after TagObservation.
        Me.LogSQLCommand("TagObservation", obs.ToString)
    End Sub
    Private Overloads Sub LogSQLCommand(Details As String)
        ' Details not tied to an observation go to the DBManager file.
        Me.LogSQLCommand("DBManager", Details)
    End Sub

    Private Overloads Sub LogSQLCommand(ClassName As String, Details As String)
        Try
            If Not System.IO.Directory.Exists(Me.logFolderPath) Then System.IO.Directory.CreateDirectory(Me.logFolderPath)

            ' One file per class name per day: ClassName "DBManager" gives DBManager_ plus the
            ' eight-digit yyyyMMdd date and .txt, so a new file starts at local midnight.
            Dim filePath As String = System.IO.Path.Combine(Me.logFolderPath, String.Concat(ClassName, "_", Date.Now.ToString("yyyyMMdd"), ".txt"))
            ' Opened in append mode with UTF-16 encoding; Write adds no line break, so consecutive
            ' entries run together unless Details ends with one.
            Using writer As New System.IO.StreamWriter(filePath, True, System.Text.Encoding.Unicode)
                writer.Write(Details)
            End Using
        Catch ex As Exception
            ' Failures while writing the log are only reported through Logger and never reach the
            ' caller.
            Logger.Log(LogLevel.Error, String.Format("Error encountered while trying to save SQLCommand log:  {0}", ex))
        End Try
    End Sub
#End Region

End Class
End Namespace
