' Runs a background thread that periodically deletes old rows from the EventLog and
' TagObservationLog tables. The thread loop waits for a shutdown, config-refresh or purge signal.
' A one-shot timer, first set to two hours, raises the purge signal. Each purge then re-arms the
' timer for the next 2:00 local time. RefreshConfig rebuilds the map from delete statement to
' retention days, and PurgeTable runs each statement in batches inside one transaction until a
' batch deletes fewer rows than the batch size.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers
Imports RenleTro.Logger
Imports GalaxyTrack_Core
Imports RenleTro.Threading
Imports System.Data.Common
Namespace GalaxyTrack_Core
Public Class DatabasePurgeManager
    Inherits ThreadManager

    Private m_PurgeTimer As System.Timers.Timer
    Private m_DatabasePurgeInProgress As Boolean = False
    Private m_ReadyPurgeCheck As ManualResetEvent
    Private m_PerformCleanupNow As New AutoResetEvent(False)
    Private m_PerformImmediatePurge As New AutoResetEvent(False)
    ''' <summary>
    ''' Keys are the delete statements and values are retention days. A table appears only when its
    ''' configured day count is above zero, so a zero or negative setting turns off purging for it.
    ''' </summary>
    Private m_PurgeDates As New SortedList(Of String, Integer)

    Private Const PurgeEventLogSql As String = "DELETE TOP (@batch) EventLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"
    Private Const PurgeTagDataLogSql As String = "DELETE TOP (@batch) TagObservationLog WHERE Timestamp < @purgeDate SELECT @rowCnt=@@ROWCOUNT"

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Purge Manager"
        End Get
    End Property

    Public Sub UpdateConfig()
        m_PerformCleanupNow.Set()
    End Sub

    Protected Overrides Sub ThreadMain()

        WaitForSignal()
        InitManager()

        Dim waitHandles As WaitHandle() = {ShutdownRequested, m_PerformCleanupNow, m_PerformImmediatePurge}
        Dim signaled As Integer = 0

        While Not ShutdownRequested.WaitOne(0, False)
            ' WaitAny returns the index of the signaled handle, and the lowest index wins when
            ' several are set. Index 0 (shutdown) matches no case, so the While test then ends the
            ' loop.
            signaled = WaitHandle.WaitAny(waitHandles)
            Select Case signaled
                Case 1
                    RefreshConfig()
                Case 2
                    PerformPurge()
            End Select
        End While

        ShutdownManager()
        ThreadExit()
    End Sub


    Protected Sub InitManager()
        Logger.Log(LogLevel.Info, "{0} Starting.", Name)

        ' The purge map is filled before the timer starts, so the first purge already has its
        ' retention settings.
        RefreshConfig()

        m_ReadyPurgeCheck = New ManualResetEvent(True)
        ' 7,200,000 ms is two hours. With AutoReset off the timer fires once, and only
        ' PerformPurge enables it again.
        m_PurgeTimer = New System.Timers.Timer(7200000.0)
        m_PurgeTimer.AutoReset = False
        AddHandler m_PurgeTimer.Elapsed, AddressOf PurgeTimer_Elapsed
        m_PurgeTimer.Enabled = True
    End Sub

    Protected Sub ShutdownManager()
        Logger.Log(LogLevel.Info, "{0} Shutting Down.", Name)
        m_ReadyPurgeCheck.Reset()
    End Sub

    Private Sub RefreshConfig()
        m_PurgeDates.Clear()

        If App.Configuration.EventLogPurgeDays > 0 Then
            m_PurgeDates.Add(PurgeEventLogSql, App.Configuration.EventLogPurgeDays)
        End If

        If App.Configuration.TagObservationLogPurgeDays > 0 Then
            m_PurgeDates.Add(PurgeTagDataLogSql, App.Configuration.TagObservationLogPurgeDays)
        End If
    End Sub

    Private Sub PerformPurge()
        ' Blocks while the event is reset. It starts set in InitManager and is reset by
        ' ShutdownManager.
        m_ReadyPurgeCheck.WaitOne()

        m_DatabasePurgeInProgress = True

        Dim purgeTime As Date

        Using dbConn As SqlConnection = New SqlConnection(AppSupport.AppDataPath.GetGalaxyConnectionString())
            For Each kvp As KeyValuePair(Of String, Integer) In m_PurgeDates
                ' Batches hold 1000 rows, and the cutoff is in UTC. For example, 30 retention days
                ' removes rows stamped earlier than the current UTC time minus 30 days.
                PurgeTable(dbConn, kvp.Key, 1000, Date.UtcNow.AddDays(-kvp.Value))
            Next
        End Using

        purgeTime = Date.Now

        ' At or after 01:00 the next run is 02:00 tomorrow; before 01:00 it is 02:00 today. For
        ' example, a purge ending at 14:30 schedules 02:00 the next day, and one ending at 00:40
        ' schedules 02:00 the same day.
        If Date.Now.TimeOfDay.CompareTo(New TimeSpan(1, 0, 0)) >= 0 Then
            purgeTime = Date.Now
            purgeTime = purgeTime.AddDays(1)
            purgeTime = purgeTime.Date
            purgeTime = purgeTime.AddHours(2)
        Else
            purgeTime = Date.Now
            purgeTime = purgeTime.Date
            purgeTime = purgeTime.AddHours(2)
        End If

        m_PurgeTimer.Interval = purgeTime.Subtract(Date.Now).TotalMilliseconds()

        m_PurgeTimer.Enabled = True

        m_ReadyPurgeCheck.Set()
        m_DatabasePurgeInProgress = False

    End Sub

    Private Sub PurgeTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        m_PerformImmediatePurge.Set()
    End Sub

    Public Shared Function PurgeTable(Source As IDbConnection, DeleteSqlCmd As String, BatchCount As Integer, PurgeDate As Date) As Boolean
        Dim complete As Boolean = False
        Try
            If (Source.State() = ConnectionState.Closed) Then
                Source.Open()
            End If

            Dim deleteCmd As IDbCommand = Source.CreateCommand()
            deleteCmd.CommandText = DeleteSqlCmd

            Dim pBatchCnt As IDbDataParameter = deleteCmd.CreateParameter()
            pBatchCnt.ParameterName = "@batch"
            pBatchCnt.Value = BatchCount

            Dim pPurgeDate As IDbDataParameter = deleteCmd.CreateParameter()
            pPurgeDate.ParameterName = "@purgeDate"
            pPurgeDate.DbType = DbType.DateTime
            pPurgeDate.Value = PurgeDate

            Dim pRowCnt As IDbDataParameter = deleteCmd.CreateParameter()
            pRowCnt.ParameterName = "@rowCnt"
            pRowCnt.Direction = ParameterDirection.Output
            ' Seeds the output value with the batch size, the same value lastCount starts from, so
            ' the loop runs at least once.
            pRowCnt.Value = BatchCount

            deleteCmd.Parameters.Add(pBatchCnt)
            deleteCmd.Parameters.Add(pPurgeDate)
            deleteCmd.Parameters.Add(pRowCnt)

            Dim lastCount As Integer = BatchCount

            Dim t As IDbTransaction = Source.BeginTransaction()

            Try

                deleteCmd.Transaction = t
                ' Repeats while each batch deletes exactly BatchCount rows. For example, 2500
                ' matching rows with a batch of 1000 give 1000, 1000 and then 500, so the loop
                ' stops after three runs. All batches commit or roll back together.
                While (BatchCount = lastCount)
                    deleteCmd.ExecuteNonQuery()
                    lastCount = CInt(CType(deleteCmd.Parameters("@rowCnt"), IDbDataParameter).Value)
                End While
                t.Commit()
                complete = True
            Catch ex As Exception
                Logger.Log(LogLevel.Error, "{0}", ex)
                Try
                    t.Rollback()
                Catch ex2 As Exception
                    Logger.Log(LogLevel.Error, "{0}", ex2)
                End Try
            End Try
        Catch ex As Exception
            Logger.Log(LogLevel.Error, "{0}", ex)
        Finally
            ' The connection is closed even on failure. Any exception leaves complete False.
            Source.Close()
        End Try
        Return complete
    End Function

End Class
End Namespace
