Imports RenleTro.Logger

Namespace GalaxyTrack_Core
''' <summary>
''' The Core's names for the process's default logger.
''' </summary>
Public Module CoreLogger
    Public Function GetLogger() As Logger
        Return Logger.DefaultLogger
    End Function

    ''' <summary>
    ''' Logs the request at Info through the default logger and returns Level unchanged. It sets no
    ''' logger's level; SetLogLevel does that.
    ''' </summary>
    Public Function CreateLogLevel(ByVal Level As LogLevel, ByVal Source As String, ByVal AppName As String) As LogLevel
        Logger.Log(LogLevel.Info, "{0}: {1} asks for log level {2}.", AppName, Source, Level)
        Return Level
    End Function

    Public Sub SetLogLevel(ByVal Level As LogLevel)
        ' Sets the level of the process-wide default logger, so every Logger.Log call in the
        ' process is filtered by it.
        Logger.DefaultLogger.Level = Level
    End Sub

    Public Sub Write(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Args() As Object)
        Logger.Log(Level, Fmt, Args)
    End Sub
End Module

Public Module BuildInfo
    Public ReadOnly Property VersionText As String
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property
End Module

Public Module CoreResources
    Public Const RTS_Core_StationConfigChanged As String = "Station Status Update"
End Module
End Namespace
