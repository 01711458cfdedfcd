' Wraps the stored-procedure calls for station records and application event logging behind one
' shared instance. Each data method opens its own connection from the configured string and builds
' its command through inherited helpers. Any exception is logged as FATAL and turned into a
' fallback value, so callers get an empty list or False rather than an exception. Methods marked
' Synchronized lock on the instance, so calls through the shared instance run one at a time.
' Station reads go through TranslateStationTable, while inserts and updates share the four-element
' array from MapStationParameters.
Imports GalaxyTRACKHostLibrary
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace GalaxyTRACK_UI
    ''' <summary>
    ''' Database manager that handles all database activity
    ''' </summary>
    Public Class DBManager
        Inherits NorthernApex.Data.SqlConnectionManager

        ''' <summary>
        ''' Read once in the constructor; every database call below connects with this same string.
        ''' </summary>
        Private m_connstring As String
        ''' <summary>
        ''' Taken from Config.GetIsAtRoot and read only by EnsureConnection, where it decides
        ''' whether a missing instance is logged.
        ''' </summary>
        Private m_connected As Boolean

        ''' <summary>
        ''' Built during type initialisation, so GetInstance always hands back this one object.
        ''' </summary>
        Private Shared ReadOnly m_instance As DBManager = New DBManager()

        ''' <summary>
        ''' The constructor is public, so further instances can be made; each reads Config afresh
        ''' and synchronizes only on itself.
        ''' </summary>
        Public Sub New()
            m_connstring = Config.GetConnectionString()
            m_connected = Config.GetIsAtRoot()
        End Sub

        Public Shared Function GetInstance() As DBManager
            Return m_instance
        End Function

        '---------------- Stations Section Start ---------------------
        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Function GetStationList() As List(Of StationConfig)
            ' Starts as an empty list, so a failure before translation returns an empty list
            ' rather than Nothing.
            Dim slist As List(Of StationConfig) = New List(Of StationConfig)()

            Try
                Using conn As SqlConnection = GetConnection(m_connstring)
                    Dim cmd As SqlCommand = GetCommand(StoredProcedures.SP_SEL_STATION_LIST, conn)
                    ' The connection must be open before TranslateStationTable calls ExecuteReader
                    ' on the command.
                    conn.Open()
                    slist = TranslateStationTable(cmd)
                End Using ' conn closed and disposed here
            Catch e As Exception
                NorthernApex.Logger.Logger.Log(NorthernApex.Logger.LogLevel.FATAL, "Error in getting the stations from the database \n {0}", e)
            End Try
            Return slist
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Function UpdateStation(ByVal StnInfo As StationConfig) As Boolean
            Try
                Using conn As SqlConnection = GetConnection(m_connstring)
                    Dim cmd As SqlCommand = GetCommand(StoredProcedures.SP_UPD_STATION, conn)

                    Dim params As SqlParameter() = MapStationParameters(StnInfo)

                    AddParameters(cmd.Parameters, params)

                    OpenConnection(conn)
                    ' The result is True only when exactly one row is affected; zero rows, for
                    ' example when no station matches, or several rows both give False.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch e As Exception
                NorthernApex.Logger.Logger.Log(NorthernApex.Logger.LogLevel.FATAL, "Error in updating  Station from the database \n {0}", e)
            End Try
            ' Reached only when an exception was caught, because a successful run returns from
            ' inside the Using block.
            Return False
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)> _
        Private Function AddStation(ByVal SeqNum As Integer, ByVal stnInfo As StationConfig) As Boolean
            Try
                Using conn As SqlConnection = GetConnection(m_connstring)
                    Dim cmd As SqlCommand = GetCommand(StoredProcedures.SP_INS_STATION_NAME, conn)
                    ' The sequence number goes in ahead of the four station fields.
                    cmd.Parameters.Add(New SqlParameter("Rec_sequence", SeqNum))
                    Dim params As SqlParameter() = MapStationParameters(stnInfo)
                    AddParameters(cmd.Parameters, params)
                    OpenConnection(conn)
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch e As Exception
                NorthernApex.Logger.Logger.Log(NorthernApex.Logger.LogLevel.FATAL, "Error in adding station to the database {0}", e)
            End Try
            Return False
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Function DeleteStation(ByVal Name As String) As Boolean
            Try
                Using conn As SqlConnection = GetConnection(m_connstring)
                    Dim cmd As SqlCommand = GetCommand(StoredProcedures.SP_DEL_STATION, conn)
                    ' This call sends a single parameter; the station name is the only value the
                    ' procedure receives.
                    Dim ParamName As New SqlParameter("@Name", Name)
                    AddParameters(cmd.Parameters, ParamName)
                    OpenConnection(conn)
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch e As Exception
                NorthernApex.Logger.Logger.Log(NorthernApex.Logger.LogLevel.FATAL, "Error in deleting station from the database \n {0}", e)
            End Try
            Return False
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Function LogEvent(ByVal Timestamp As DateTime, ByVal Level As String, ByVal Message As String) As Boolean
            Try
                Using conn As SqlConnection = GetConnection(m_connstring)
                    Dim cmd As SqlCommand = GetCommand(StoredProcedures.SP_INS_APP_EVENT_LOG, conn)

                    ' Set parameters
                    Dim paramTimestamp As New SqlParameter("@Timestamp", Timestamp)
                    Dim paramLevel As New SqlParameter("@Level", Level)
                    Dim paramMessage As New SqlParameter("@Message", Message)

                    AddParameters(cmd.Parameters, paramTimestamp)
                    AddParameters(cmd.Parameters, paramLevel)
                    AddParameters(cmd.Parameters, paramMessage)
                    OpenConnection(conn)
                    ' A single inserted row counts as success; the timestamp is passed exactly as
                    ' the caller supplied it.
                    Return cmd.ExecuteNonQuery() = 1
                End Using
            Catch e As Exception
                NorthernApex.Logger.Logger.Log(NorthernApex.Logger.LogLevel.FATAL, "Error in logging events to the database \n {0}", e)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The command's connection must already be open. Each row read becomes one StationConfig,
        ''' so a result set with no rows gives an empty list.
        ''' </summary>
        Private Function TranslateStationTable(ByVal cmd As SqlCommand) As List(Of StationConfig)
            Dim stationList As List(Of StationConfig) = New List(Of StationConfig)()
            Using reader As SqlDataReader = cmd.ExecuteReader()
                Do While reader.Read()
                    Dim stn As New StationConfig() With _
                        {
                            .Name = SafeGetString(reader, DBFields.NAME),
                            .Description = SafeGetString(reader, DBFields.DESCRIPTION),
                            .IsEnabled = SafeGetBoolean(reader, DBFields.ENABLED),
                            .StationAlias = SafeGetString(reader, DBFields.STNALIAS)
                        }

                    stationList.Add(stn)
                Loop
            End Using
            Return stationList
        End Function

        Private Function MapStationParameters(ByVal stnInfo As StationConfig) As SqlParameter()
            ' VB array bounds give the upper index, so (3) makes four slots, 0 to 3, one for each
            ' station field.
            Dim params As SqlParameter() = New SqlParameter(3) {}

            params(0) = CreateNVarChar(DBFields.NAME, stnInfo.Name)
            params(1) = CreateNVarChar(DBFields.DESCRIPTION, stnInfo.Description)
            ' The Boolean is first converted by CreateBitFromBoolean and the result is then sent
            ' through the same NVarChar helper as the text fields.
            params(2) = CreateNVarChar(DBFields.ENABLED, CreateBitFromBoolean(stnInfo.IsEnabled))
            params(3) = CreateNVarChar(DBFields.STNALIAS, stnInfo.StationAlias, 50, True)

            Return params
        End Function

        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Function AddStation(ByVal StnInfo As StationConfig, ByVal SeqNum As Integer) As Boolean
            ' Forwards to the private overload with the arguments swapped and returns its result
            ' unchanged, so a failed or zero-row insert gives False.
            If Not AddStation(SeqNum, StnInfo) Then
                Return False
            End If
            Return True
        End Function
        '---------------- Stations Section End ---------------------

        Private Function EnsureConnection() As Boolean
            ' When no instance is found, a FATAL message is logged only if m_connected is True;
            ' either way the method then returns False.
            If (DBManager.GetInstance Is Nothing) Then
                If (m_connected) Then
                    NorthernApex.Logger.Logger.Log(NorthernApex.Logger.LogLevel.FATAL, "No database connection")
                End If
                Return False
            End If
            Return True
        End Function
    End Class
End Namespace
