' Logger subclass that writes each message as a database row through DBManager.LogEvent, with the
' level stored as its enum name and the text formatted from Fmt and Params.
Imports RenleTro.Logger.Logger
Imports RenleTro.Logger
Imports System.Threading

Namespace GalaxyTrack_UI
Public Class DBEventLogger
    Inherits RenleTro.Logger.Logger

    Sub New()
        MyBase.New(RenleTro.Logger.LogLevel.Info)
    End Sub

    Sub New(ByVal AltLogger As RenleTro.Logger.Logger)
        MyBase.New(AltLogger)
    End Sub

    Sub New(ByVal LogLevel As LogLevel)
        MyBase.New(LogLevel)
    End Sub

    Sub New(ByVal LogLevel As LogLevel, ByVal AltLogger As RenleTro.Logger.Logger)
        MyBase.New(LogLevel, AltLogger)
    End Sub

    Private InLogMsgCount As Integer = 0
    Private InLogMsgLock As New Object

    Protected Overrides Function LogMessage(ByVal Timestamp As Date, ByVal Level As RenleTro.Logger.LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean

        Dim RetVal As Boolean = False

        ' TryEnter does not wait: if another thread is mid-write, this message is dropped and
        ' False returned. Monitor is reentrant, so a nested call on the same thread gets in, but
        ' it sees the counter above 1 and writes nothing, which stops a log write from recursing
        ' into itself.
        If Monitor.TryEnter(InLogMsgLock) Then
            If Interlocked.Increment(InLogMsgCount) = 1 Then
                Try
                    Dim db As DBManager = DBManager.GetInstance
                    If db IsNot Nothing Then
                        If db.IsOpen = True Then
                            ' For example Fmt "{0} stations" with Params {3} stores "3 stations";
                            ' a bad format or database error is swallowed and leaves RetVal False.
                            RetVal = db.LogEvent(Timestamp, Level.ToString, String.Format(Fmt, Params))
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            Interlocked.Decrement(InLogMsgCount)
            Monitor.Exit(InLogMsgLock)
        End If

        Return RetVal
    End Function

End Class
End Namespace
