Namespace RenleTro.Logger
''' <summary>
''' Message levels, most severe first. A logger writes a message whose level is at or below its own;
''' names of one level share its value.
''' </summary>
Public Enum LogLevel
    [Error] = 0
    EventLogError = 0
    Warning = 1
    Info = 2
    Information = 2
    Normal = 2
    Debug = 3
    Trace = 4
End Enum

''' <summary>
''' Writes timestamped lines to a log file and hands every message on to its AltLogger. The
''' process's default logger writes to LogFile in the data folder.
''' </summary>
Public Class Logger
    Public Shared Property LogFile As String = IO.Path.Combine(AppSupport.AppDataPath.GetDataFolder(), My.Application.Info.AssemblyName & ".log")
    Public Shared ReadOnly Property DefaultLogger As New Logger(LogLevel.Info)
    Private Shared ReadOnly FileLock As New Object

    Public Property Level As LogLevel
    Public Property AltLogger As Logger

    Public Sub New(ByVal Level As LogLevel)
        Me.New(Level, Nothing)
    End Sub

    Public Sub New(ByVal AltLogger As Logger)
        Me.New(LogLevel.Info, AltLogger)
    End Sub

    Public Sub New(ByVal Level As LogLevel, ByVal AltLogger As Logger)
        Me.Level = Level
        Me.AltLogger = AltLogger
    End Sub

    ''' <summary>
    ''' Writes the message when its level passes this logger's level, and hands it on.
    ''' </summary>
    Public Function Write(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Dim written As Boolean = False
        If Level <= Me.Level Then written = LogMessage(Date.Now, Level, Fmt, Params)
        If AltLogger IsNot Nothing Then AltLogger.Write(Level, Fmt, Params)
        Return written
    End Function

    Protected Overridable Function LogMessage(ByVal Timestamp As Date, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            Dim text As String = If(Params Is Nothing OrElse Params.Length = 0, Fmt, String.Format(Fmt, Params))
            SyncLock FileLock
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(LogFile))
                IO.File.AppendAllText(LogFile, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-7} {2}{3}", Timestamp, Level, text, Environment.NewLine))
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub Log(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Args() As Object)
        DefaultLogger.Write(Level, Fmt, Args)
    End Sub
End Class
End Namespace
