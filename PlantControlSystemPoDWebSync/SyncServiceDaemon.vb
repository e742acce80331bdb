' Starts the sync service's scheduled tasks once every configured server's databases can be
' reached and upgraded, retries once a minute on a timer until a start succeeds, and stops the
' tasks again on shutdown. OnStart and each timer tick both call TryStart. TryStart tests
' connections, upgrades schemas, then builds one task per service task type per server into
' m_lstTasks. A mutex, tested without waiting, keeps two start attempts from running together.
' OnStop takes that mutex and then disposes it, so a late timer tick cannot start tasks after
' shutdown.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports Valtatia.Logging

Public Class SyncServiceDaemon
    ''' <summary>
    ''' Held by whichever start attempt is running; created in OnStart and set to Nothing by OnStop,
    ''' which tells later timer ticks to give up.
    ''' </summary>
    Private m_mStartupMutex As Threading.Mutex
    ''' <summary>
    ''' Retry timer; it exists only after a failed OnStart attempt and is disposed once a retry
    ''' succeeds or the daemon stops.
    ''' </summary>
    Private m_tStartupTimer As Threading.Timer

    ''' <summary>
    ''' Every task created by the current start attempt, in server order; Nothing before any start
    ''' and after a failed one.
    ''' </summary>
    Private m_lstTasks As List(Of TaskBase)

    Public Sub New()

    End Sub

    Public Sub OnStart()
        Try
            Valtatia.Logging.Log.LogInfo("Attempting immediate start of service tasks")

            m_mStartupMutex = New Threading.Mutex()

            ' WaitOne(0) returns at once, so if another attempt already holds the mutex this call
            ' skips TryStart rather than blocking.
            If m_mStartupMutex.WaitOne(0) Then
                Try
                    TryStart()
                Finally
                    m_mStartupMutex.ReleaseMutex()
                End Try
            End If
        Catch e As Exception
            Valtatia.Logging.Log.LogWarning("Error starting service tasks. Databases may not be contactable yet. Service will retry periodically before starting tasks. Error: " & e.GetType().Name & ": " & e.Message)

            ' Any failure in a connection test, a schema upgrade or task creation lands here; the
            ' first retry comes after one minute, then one every minute.
            m_tStartupTimer = New Threading.Timer(AddressOf StartupTimerElapsed, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
        End Try
    End Sub

    Public Sub OnStop()
        Valtatia.Logging.Log.LogInfo("Stopping daemon")

        ' Waits for a start attempt that is running and keeps the mutex, so no retry tick starts
        ' tasks after the schedules below are stopped.
        If Not m_mStartupMutex Is Nothing Then m_mStartupMutex.WaitOne()

        StopSchedules()

        ' Same lock as the check in StartupTimerElapsed, so a tick either sees the mutex before
        ' disposal and fails WaitOne(0) because OnStop holds it, or sees Nothing.
        SyncLock Me
            If Not m_mStartupMutex Is Nothing Then
                m_mStartupMutex.Dispose()
                m_mStartupMutex = Nothing
            End If
        End SyncLock

        If Not m_tStartupTimer Is Nothing Then
            m_tStartupTimer.Dispose()
            m_tStartupTimer = Nothing
        End If

        Valtatia.Logging.Log.LogInfo("Daemon stopped")
    End Sub

    Private Sub StartupTimerElapsed()
        ' A tick that comes during or after OnStop finds the mutex taken or gone and does nothing.
        Dim blnOwned As Boolean
        SyncLock Me
            blnOwned = m_mStartupMutex IsNot Nothing AndAlso m_mStartupMutex.WaitOne(0)
        End SyncLock

        If blnOwned Then
            Try
                TryStart()

                ' Reached only when TryStart returned without throwing; a failed attempt leaves
                ' the timer running for the next tick.
                m_tStartupTimer.Dispose()
                m_tStartupTimer = Nothing
            Catch e As Exception
                Valtatia.Logging.Log.LogWarning("Error starting service tasks, will retry. Error: " & e.GetType().Name & ": " & e.Message)
            Finally
                m_mStartupMutex.ReleaseMutex()
            End Try
        End If
    End Sub

    Private Sub TryStart()
        TestConnections()
        UpgradeDatabases()

        ' On a partial start, tasks already created for earlier servers are disposed so a later
        ' retry begins from an empty list, and the exception is rethrown for the caller to log and
        ' retry.
        Try
            StartSchedules()
        Catch
            If Not m_lstTasks Is Nothing Then
                For Each ts In m_lstTasks
                    ts.Dispose()
                Next

                m_lstTasks = Nothing
            End If

            Throw
        End Try

        Log.LogInfo("Daemon started")
    End Sub

    Private Sub TestConnections()
        ' The first server that fails to open or to run SELECT 1 ends the loop, so later servers
        ' are not tested on that attempt.
        For Each ss In Settings.Servers
            Log.LogDebug("Testing connection for server """ & If(ss.Name, "Unknown") & ".")

            Try
                Using db As New Data.SqlClient.SqlConnection(ss.SmsConnectionString)
                    db.Open()

                    Using cmd As New Data.SqlClient.SqlCommand("SELECT 1", db)
                        cmd.ExecuteScalar()
                    End Using

                    db.Close()
                End Using

                Log.LogDebug("Connection OK")
            Catch ex As Exception
                Log.LogWarning("Failed to connect to database for server """ & If(ss.Name, "Unknown") & ".")

                Throw
            End Try
        Next

        Log.LogDebug("All connections succeeded")
    End Sub

    Private Sub UpgradeDatabases()
        Log.LogInfo("Checking database versions...")

        ' For each server the PCS schema is upgraded before the SMS schema; an error on either
        ' stops further servers and aborts the start.
        For Each ss In Settings.Servers
            Try
                DatabaseUpgrade.UpgradeDatabasePCS(ss.PcsConnectionString,
                    If(ss.Name, "Unknown"))

                DatabaseUpgrade.UpgradeDatabaseSMS(ss.SmsConnectionString,
                    If(ss.Name, "Unknown"))
            Catch e As Exception
                Log.LogError("Failed to check/upgrade database schema for server """ & If(ss.Name, "Unknown") & ".", e)

                Throw
            End Try
        Next

        Log.LogInfo("Database version check complete.")
    End Sub

    Private Sub StartSchedules()
        Log.LogInfo("Starting scheduled tasks...")

        m_lstTasks = New List(Of TaskBase)

        For Each ss In Settings.Servers
            Log.LogInfo("Starting tasks for server """ & ss.Name & """.")

            StartServerEntry(ss)
        Next

        Log.LogInfo("Scheduled tasks started.")
    End Sub

    Private Sub StopSchedules()
        Log.LogInfo("Stopping scheduled tasks...")

        If Not m_lstTasks Is Nothing Then
            For Each ts In m_lstTasks
                Log.LogInfo("Stopped task schedule: " & ts.TaskName)

                ts.Dispose()
            Next

            m_lstTasks.Clear()
        End If

        Log.LogInfo("All scheduled tasks stopped.")
    End Sub

    Private Sub StartServerEntry(ssServerSettings As ServerSettings)
        For Each tTask In TaskBase.GetServiceTasks()
            Dim tbTask As TaskBase = TaskBase.Create(tTask)

            ' Init runs before the task is listed, and the task is listed before InitSchedule, so
            ' if scheduling throws, TryStart's cleanup still disposes this task.
            tbTask.Init(ssServerSettings)

            m_lstTasks.Add(tbTask)

            tbTask.InitSchedule()
        Next
    End Sub
End Class
