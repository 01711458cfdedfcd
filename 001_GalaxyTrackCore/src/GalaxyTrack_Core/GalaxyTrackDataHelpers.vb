Imports System.Data.SqlClient
Imports RenleTro.Logger

Namespace GalaxyTrack_Core
Partial Public Class GalaxyTrackData
    ''' <summary>
    ''' The calling method and its source line, as a reply's default message.
    ''' </summary>
    Private Shared ReadOnly Property SourceCodeLineString As String
        Get
            ' Frame 0 is this getter, so frame 1 is the method that read the property.
            ' GetFileLineNumber gives 0 when no debug symbols are available.
            Dim frame As New StackFrame(1, True)
            Return String.Format("{0} line {1}", frame.GetMethod().Name, frame.GetFileLineNumber())
        End Get
    End Property

    ''' <summary>
    ''' Local time, not UTC.
    ''' </summary>
    Private Shared Function TimeStamp() As Date
        Return Date.Now
    End Function

    Private Shared Sub LogMessage(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Args() As Object)
        Logger.Log(Level, Fmt, Args)
    End Sub

    ''' <summary>
    ''' Returns DefaultValue for Nothing or DBNull, otherwise CStr of the value, trimmed when Trim
    ''' is set. Example: "  AB " with Trim gives "AB".
    ''' </summary>
    Private Shared Function GetSqlDataReaderString(ByVal Value As Object, ByVal DefaultValue As String, ByVal Trim As Boolean) As String
        Return RenleTro.Data.SqlConnectionManager.GetStringValue(Value, DefaultValue, Trim)
    End Function

    ''' <summary>
    ''' An nvarchar parameter. Size 0 leaves the size to the value, and NullIfEmpty sends "" or
    ''' Nothing as NULL.
    ''' </summary>
    Private Shared Function CreateSqlParameter(ByVal Name As String, ByVal Value As String, ByVal Size As Integer, ByVal NullIfEmpty As Boolean) As SqlParameter
        Return RenleTro.Data.SqlConnectionManager.AsSqlParameter(Name, Value, Size, NullIfEmpty)
    End Function

    Private Shared Function CreateSqlParameter(ByVal Name As String, ByVal Value As Integer) As SqlParameter
        Return New SqlParameter(Name, SqlDbType.Int) With {.Value = Value}
    End Function

    ''' <summary>
    ''' A datetime parameter; NullIfEmpty sends an unset date as NULL.
    ''' </summary>
    Private Shared Function CreateSqlParameter(ByVal Name As String, ByVal Value As Date, ByVal NullIfEmpty As Boolean) As SqlParameter
        ' Date.MinValue is what an unset Date holds, so it counts as empty. It is sent as NULL
        ' only when NullIfEmpty is set. CObj makes both branches Object, so the If operator can
        ' return DBNull or a Date.
        Return New SqlParameter(Name, SqlDbType.DateTime) With {.Value = If(NullIfEmpty AndAlso Value = Date.MinValue, CObj(DBNull.Value), Value)}
    End Function
End Class
End Namespace
