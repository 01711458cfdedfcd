Imports System.Data.SqlClient

Namespace RenleTro.Data
''' <summary>
''' Keeps the connection string that OpenDatabase tried, and whether the database answered.
''' </summary>
Public Class SqlConnectionManager
    ''' <summary>
    ''' The caller's string with ConnectTimeout applied. Each CreateOpenConnection builds a new
    ''' connection from it.
    ''' </summary>
    Private mConnectionString As String
    ''' <summary>
    ''' Reflects only the last OpenDatabase test, or a later CloseDatabase or lost-connection
    ''' notice. Failures on connections callers open do not clear it.
    ''' </summary>
    Private mIsOpen As Boolean

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mIsOpen
        End Get
    End Property

    Public Function OpenDatabase(ByVal ConnectionString As String, ByVal TimeoutSeconds As Integer) As Boolean
        ' The builder is outside the Try, so a malformed connection string throws instead of
        ' returning False. ConnectTimeout replaces any timeout given in the string.
        mConnectionString = New SqlConnectionStringBuilder(ConnectionString) With {.ConnectTimeout = TimeoutSeconds}.ConnectionString
        Try
            ' Opens a connection only to test that the database answers, then disposes it at once.
            CreateOpenConnection().Dispose()
            mIsOpen = True
        Catch ex As Exception
            Logger.Logger.Log(Logger.LogLevel.Error, "OpenDatabase: {0}", ex.Message)
            mIsOpen = False
        End Try
        Return mIsOpen
    End Function

    ''' <summary>
    ''' Clears only the flag. Connections handed out by CreateOpenConnection belong to their
    ''' callers, who must dispose them.
    ''' </summary>
    Public Sub CloseDatabase()
        mIsOpen = False
    End Sub

    ''' <summary>
    ''' Returns an open connection that the caller owns and must dispose. OpenDatabase must have run
    ''' first to set the connection string.
    ''' </summary>
    Public Function CreateOpenConnection() As SqlConnection
        Dim cn As New SqlConnection(mConnectionString)
        Try
            cn.Open()
        Catch
            ' Disposes the failed connection before rethrowing, so it is not left behind. The
            ' original exception is rethrown unchanged.
            cn.Dispose()
            Throw
        End Try
        Return cn
    End Function

    Protected Sub OnNotifyDBComponentsOfLostConnection()
        mIsOpen = False
    End Sub

    Public Function CheckNull(ByVal Value As Object, ByVal DefaultValue As Object) As Object
        ' Example: DBNull with DefaultValue 0 gives 0, while a real value passes through as it is.
        Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, Value)
    End Function

    Public Function CreateParameter(ByVal Name As String, ByVal Value As Object) As SqlParameter
        ' The SQL type is inferred from the value's .NET type.
        Return New SqlParameter(Name, Value)
    End Function

    Public Function CreateStringParameter(ByVal Name As String, ByVal Value As String, Optional ByVal Size As Integer = 0, Optional ByVal NullIfEmpty As Boolean = False) As SqlParameter
        Return AsSqlParameter(Name, Value, Size, NullIfEmpty)
    End Function

    ''' <summary>
    ''' An nvarchar parameter; Size 0 leaves the size to the value. NullIfEmpty sends an empty or
    ''' missing value as NULL.
    ''' </summary>
    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As String, ByVal Size As Integer, ByVal NullIfEmpty As Boolean) As SqlParameter
        Dim p As New SqlParameter(Name, SqlDbType.NVarChar)
        ' A Size of 0 or less leaves Size unset.
        If Size > 0 Then p.Size = Size
        ' Example: Value "" with NullIfEmpty True is sent as NULL; with NullIfEmpty False it is
        ' sent as an empty string. CObj lets the If operator return either DBNull or the string.
        p.Value = If(NullIfEmpty AndAlso String.IsNullOrEmpty(Value), CObj(DBNull.Value), Value)
        Return p
    End Function

    Public Shared Function GetStringValue(ByVal Value As Object, ByVal DefaultValue As String, ByVal Trim As Boolean) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
        ' CStr converts non-string values too, so an integer 42 gives "42".
        Return If(Trim, CStr(Value).Trim(), CStr(Value))
    End Function
End Class
End Namespace
