Imports RenleTro.Logger

Namespace GalaxyTrack_UI
''' <summary>
''' The UI's log: each message goes to the database EventLog through DBEventLogger and to the UI's log
''' file. LogMsg writes only messages that pass the default logger's level; LogMsgUncond writes all.
''' </summary>
Public Module AppLogger
    Private ReadOnly TheLogger As New DBEventLogger(LogLevel.Trace, New Logger(LogLevel.Trace))

    Sub New()
        Logger.LogFile = IO.Path.Combine(AppSupport.ConnectionStrings.GetDataFolder(), "GalaxyTrackUI.log")
    End Sub

    Public Sub LogMsg(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Args() As Object)
        If Level <= Logger.DefaultLogger.Level Then LogMsgUncond(Level, Fmt, Args)
    End Sub

    Public Sub LogMsgUncond(ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Args() As Object)
        TheLogger.Write(Level, Fmt, Args)
    End Sub

    ''' <summary>
    ''' Empties the log file.
    ''' </summary>
    Public Sub Clear()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Logger.LogFile))
        IO.File.WriteAllText(Logger.LogFile, "")
    End Sub
End Module
End Namespace
