' Shared data access object for station records and event logging backed by SQL Server procedures.
' Callers reach the single instance through GetInstance; each public operation is synchronized on
' that instance, opens its own SqlConnection from ConnStr and disposes it on leaving the Using
' block. Errors are caught, logged through AppLogger and turned into False or an empty list, so
' callers see failure only as a return value. StationMaster fields map to the Name, Description,
' IPAddress and Alias columns and parameters.
Imports GalaxyTrackHostLibrary
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports RenleTro.Logger

Namespace GalaxyTrack_UI
Public Class DBManager
    Inherits RenleTro.Data.SqlConnectionManager

    ''' <summary>
    ''' Created when the type is first touched; ConnStr is read from App.Configuration at that
    ''' moment and not refreshed, so configuration must be in place before any DBManager use, and
    ''' later edits are not seen by this instance.
    ''' </summary>
    Private Shared TheInstance As New DBManager

    Private ConnStr As String = AppSupport.ConnectionStrings.GetConnectionString
    Private LastCheckOk As Boolean = False

    Public Shared Function GetInstance() As DBManager
        Return TheInstance
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Synchronized on an instance method locks on the instance itself, so only one of the marked
    ''' methods runs at a time on the shared DBManager.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Function GetStationList() As List(Of StationMaster)
        Dim StnList As New List(Of StationMaster)
        Try
            Using Connection As New SqlConnection(ConnStr)
                Dim cmd As New SqlCommand("GetStationList", Connection)
                Connection.Open()
                ' Returning inside Using lets LoadFromCmd finish reading before the connection is
                ' disposed. On error the empty StnList comes back, which looks the same as a table
                ' with no stations.
                Return LoadFromCmd(cmd)
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "DBManager.GetStationList: {0}", ex)
        End Try
        Return StnList
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Function UpdateStation(ByVal StnInfo As StationMaster) As Boolean
        Try
            Using Connection As New SqlConnection(ConnStr)
                Dim cmd As New SqlCommand("StationUpdate", Connection)
                cmd.CommandType = CommandType.StoredProcedure
                Dim Params() As SqlParameter = AsParameterArray(StnInfo)
                cmd.Parameters.AddRange(Params)
                Connection.Open()
                ' True only when exactly one row is reported changed; zero, several, or -1 when
                ' the procedure suppresses row counts all give False.
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "DBManager.UpdateStation: {0}", ex)
        End Try
        Return False
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Overloads Function InsertStation(ByVal StnInfo As StationMaster) As Boolean
        Try
            Using Connection As New SqlConnection(ConnStr)
                Dim cmd As New SqlCommand("StationInsert", Connection)
                cmd.CommandType = CommandType.StoredProcedure
                Dim Params() As SqlParameter = AsParameterArray(StnInfo)
                cmd.Parameters.AddRange(Params)
                Connection.Open()
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "DBManager.InsertStation: {0}", ex)
        End Try
        Return False
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Function DeleteStation(ByVal Name As String) As Boolean
        Try
            Using Connection As New SqlConnection(ConnStr)
                Dim cmd As New SqlCommand("StationDelete", Connection)
                cmd.CommandType = CommandType.StoredProcedure
                ' Stations are deleted by Name alone.
                cmd.Parameters.Add(New SqlParameter("Name", Name))
                Connection.Open()
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "DBManager.DeleteStation: {0}", ex)
        End Try
        Return False
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Function LogEvent(ByVal Timestamp As DateTime, Level As String, Message As String) As Boolean
        Try
            Using Connection As New SqlConnection(ConnStr)
                Dim cmd As New SqlCommand("LogEvent", Connection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("Timestamp", Timestamp))
                cmd.Parameters.Add(New SqlParameter("Level", Level))
                cmd.Parameters.Add(New SqlParameter("Message", Message))
                Connection.Open()
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "DBManager.LogEvent: {0}", ex)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Expects the command's connection to be open already; builds one StationMaster per row, with
    ''' the Alias column going to StationAlias.
    ''' </summary>
    Private Overloads Function LoadFromCmd(ByVal cmd As SqlCommand) As List(Of StationMaster)
        Dim StnList As New List(Of StationMaster)

        Using Rdr As SqlDataReader = cmd.ExecuteReader
            Do While Rdr.Read
                Dim StnInfo As New StationMaster

                StnInfo.Name = GetStringValue(Rdr("Name"), Nothing, True)
                StnInfo.Description = GetStringValue(Rdr("Description"), Nothing, True)
                StnInfo.IPAddress = GetStringValue(Rdr("IPAddress"), Nothing, True)
                StnInfo.StationAlias = GetStringValue(Rdr("Alias"), Nothing, True)

                StnList.Add(StnInfo)
            Loop
        End Using

        Return StnList
    End Function

    ''' <summary>
    ''' Shared by UpdateStation and InsertStation, so the StationUpdate and StationInsert procedures
    ''' receive the same four parameters by name.
    ''' </summary>
    Private Overloads Function AsParameterArray(ByVal StnInfo As StationMaster) As SqlParameter()
        Return New SqlParameter() {
            New SqlParameter("Name", StnInfo.Name),
            New SqlParameter("Description", StnInfo.Description),
            New SqlParameter("IPAddress", StnInfo.IPAddress),
            AsSqlParameter("Alias", StnInfo.StationAlias, 20, True)
        }

    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Overloads Function AddStation(StnInfo As StationMaster, SeqNum As Integer) As Boolean

        ' InsertStation is synchronized on the same instance, which is allowed here because the
        ' lock is reentrant on this thread.
        If Not InsertStation(StnInfo) Then Return False

        Return True
    End Function

    Private Function ConnectionCheck() As Boolean
        ' Logs only on a change from success to failure: results True, False, False write one
        ' entry; since LastCheckOk starts False, a failure on the very first check writes none.
        If TheInstance.IsOpen = False Then
            If LastCheckOk Then
                AppLogger.LogMsg(LogLevel.Error, "DBManager Connection check failed", {})
            End If
            LastCheckOk = False
        Else
            LastCheckOk = True
        End If
        Return LastCheckOk
    End Function

End Class
End Namespace
