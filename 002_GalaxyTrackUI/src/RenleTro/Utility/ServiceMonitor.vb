Imports System.ServiceProcess

Namespace RenleTro.Utility
''' <summary>
''' Watches a service and raises StatusChanged with its first status and with every change. Where the
''' platform has no service controller (Mono), a service run by mono-service counts as running while
''' its lock file, /tmp/(service name without spaces).exe.lock, names a live process.
''' </summary>
Public Class ServiceMonitor
    Inherits Threading.ThreadManager

    Public Delegate Sub StatusChangedDelegate(ByVal SvcName As String, ByVal NewStatus As ServiceControllerStatus)
    Public Event StatusChanged As StatusChangedDelegate

    Private ReadOnly mServiceName As String
    Private mCurrentStatus As ServiceControllerStatus

    Public Sub New(ByVal ServiceName As String)
        mServiceName = ServiceName
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Service Monitor"
        End Get
    End Property

    Public ReadOnly Property CurrentStatus As ServiceControllerStatus
        Get
            Return mCurrentStatus
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        Dim reported As Boolean = False
        Do
            Dim status As ServiceControllerStatus = ReadStatus()
            If Not reported OrElse status <> mCurrentStatus Then
                mCurrentStatus = status
                reported = True
                RaiseEvent StatusChanged(mServiceName, status)
            End If
        Loop Until ShutdownRequested.WaitOne(1000)
    End Sub

    Private Function ReadStatus() As ServiceControllerStatus
        Try
            Using controller As New ServiceController(mServiceName)
                Return controller.Status
            End Using
        Catch ex As NotImplementedException
            Dim lockFile As String = "/tmp/" & mServiceName.Replace(" ", "") & ".exe.lock"
            Dim pid As Integer
            If IO.File.Exists(lockFile) AndAlso Integer.TryParse(IO.File.ReadAllText(lockFile).Trim(), pid) AndAlso IO.Directory.Exists("/proc/" & pid) Then
                Return ServiceControllerStatus.Running
            End If
        Catch ex As InvalidOperationException
            ' The service is not installed.
        End Try
        Return ServiceControllerStatus.Stopped
    End Function
End Class
End Namespace
