' Operator debug form for the sync system. Each upload or download button passes a task type to
' RunTask, which disables the server picker, config button, daemon button and both group boxes. It
' then reads the selected server on the UI thread and hands a closure to one BackgroundWorker.
' DoWork runs that closure off the UI thread, and RunWorkerCompleted logs and shows any error,
' then re-enables the controls. The form can also upgrade the PCS and SMS databases for every
' configured server, or host the sync daemon in-process until it is stopped.
Imports System.ComponentModel
Imports Valtatia.Logging
Imports Valtatia.DatabaseUpgrade

Public Class frmDebug

    ''' <summary>
    ''' One worker runs every task. RunWorkerAsync throws if the worker is still busy, and that
    ''' exception lands in the clicked button's Catch block.
    ''' </summary>
    Private WithEvents m_bwProcessor As New BackgroundWorker


    Private Sub frmDebug_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Binds the server list on load so a server is selected before any task button is used.
        PopulateServers()

    End Sub

    Private Sub cmbServer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbServer.SelectedIndexChanged

        ' SelectedIndex is -1 when nothing is selected, for example when no servers are
        ' configured. In that case both group boxes stay disabled.
        gbCompany.Enabled = (cmbServer.SelectedIndex >= 0)
        gbWarehouse.Enabled = (cmbServer.SelectedIndex >= 0)

    End Sub

    Private Sub butConfig_Click(sender As Object, e As EventArgs) Handles butConfig.Click

        Using frmCfg As New frmConfig
            frmCfg.StartPosition = FormStartPosition.CenterParent
            frmCfg.ShowDialog(Me)
            ' Rebinds after the dialog closes so the list reflects edits made in the config form.
            PopulateServers()
        End Using

    End Sub

    Private Sub butCheckDb_Click(sender As Object, e As EventArgs) Handles butCheckDb.Click

        Try

            Log.LogInfo("Checking database versions...")

            ' Loops over every configured server regardless of the combo selection. It runs on the
            ' UI thread, so the form blocks until all upgrades finish.
            For Each ss As ServerSettings In Settings.Servers

                ' If(ss.Name, "Unknown") substitutes the label only when Name is Nothing; an empty
                ' name is passed through unchanged.
                DatabaseUpgrade.UpgradeDatabasePCS(ss.PcsConnectionString, If(ss.Name, "Unknown"))

                ' PCS is upgraded before SMS. An exception from either stops the loop, so later
                ' servers are skipped and the message box reports the failure.
                DatabaseUpgrade.UpgradeDatabaseSMS(ss.SmsConnectionString, If(ss.Name, "Unknown"))

            Next

            Log.LogInfo("Database version check complete.")

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    ''' <summary>
    ''' Non-Nothing only while the daemon runs; this state drives the Start/Stop toggle below.
    ''' </summary>
    Private m_ssdDaemon As SyncServiceDaemon

    Private Sub butDaemon_Click(sender As Object, e As EventArgs) Handles butDaemon.Click

        If (m_ssdDaemon Is Nothing) Then

            m_ssdDaemon = New SyncServiceDaemon
            ' Calls the service start logic directly, so the daemon runs inside this process
            ' rather than as an installed service.
            m_ssdDaemon.OnStart()

            cmbServer.Enabled = False

            butConfig.Enabled = False

            butCheckDb.Enabled = False

            gbCompany.Enabled = False
            gbWarehouse.Enabled = False

            butDaemon.Text = "Stop"

        Else

            m_ssdDaemon.OnStop()
            ' Dropping the reference makes the next Start click create a fresh daemon instead of
            ' restarting the stopped one.
            m_ssdDaemon = Nothing

            cmbServer.Enabled = True

            butConfig.Enabled = True

            butCheckDb.Enabled = True

            gbCompany.Enabled = True
            gbWarehouse.Enabled = True

            butDaemon.Text = "Start"

        End If

    End Sub

    Private Sub butUploadEmployees_Click(sender As Object, e As EventArgs) Handles butUploadEmployees.Click

        Try

            ' Only errors from the synchronous part of RunTask reach this Catch, such as a busy
            ' worker. Failures inside the task arrive later as e.Error in RunWorkerCompleted.
            RunTask(Of EmployeesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butUploadPaymentTypes_Click(sender As Object, e As EventArgs) Handles butUploadPaymentTypes.Click

        Try

            RunTask(Of PaymentTypesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butDownloadPhotos_Click(sender As Object, e As EventArgs) Handles butDownloadPhotos.Click

        Try

            RunTask(Of PhotosTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butUploadReturnNoteTemplates_Click(sender As Object, e As EventArgs) Handles butUploadReturnNoteTemplates.Click

        Try

            RunTask(Of ReturnNotesTemplatesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butUploadVehicles_Click(sender As Object, e As EventArgs) Handles butUploadVehicles.Click

        Try

            RunTask(Of VehiclesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butDownloadGps_Click(sender As Object, e As EventArgs) Handles butDownloadGps.Click
        Try

            RunTask(Of GpsTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butDownloadDevices_Click(sender As Object, e As EventArgs) Handles butDownloadDevices.Click
        Try

            RunTask(Of DeviceTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butDownloadCompletedDeliveries_Click(sender As Object, e As EventArgs) Handles butDownloadCompletedDeliveries.Click

        Try

            RunTask(Of CompletedDeliveriesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butDownloadUpdatedDeliveries_Click(sender As Object, e As EventArgs) Handles butDownloadUpdatedDeliveries.Click

        Try

            RunTask(Of UpdatedDeliveriesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butUploadPendingDeliveries_Click(sender As Object, e As EventArgs) Handles butUploadPendingDeliveries.Click

        Try

            RunTask(Of PendingDeliveriesTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Sub butDownloadReturns_Click(sender As Object, e As EventArgs) Handles butDownloadReturns.Click

        Try

            RunTask(Of ReturnsTask)()

        Catch ex As Exception

            MsgBox("Error: " & ex.GetType.Name & ": " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End Try

    End Sub

    Private Function GetSelectedServer() As ServerSettings

        ' Returns Nothing when no item is selected. CType throws InvalidCastException if the bound
        ' item is not a ServerSettings.
        Return CType(cmbServer.SelectedItem, ServerSettings)

    End Function

    Private Sub PopulateServers()

        ' DisplayMember is set before DataSource so items show their Name from the first bind.
        cmbServer.DisplayMember = "Name"
        cmbServer.DataSource = Settings.Servers

    End Sub

    ''' <summary>
    ''' The constraints require T to derive from TaskBase and have a parameterless constructor, so
    ''' the closure can create it with New T.
    ''' </summary>
    Private Sub RunTask(Of T As {TaskBase, New})()

        cmbServer.Enabled = False

        butConfig.Enabled = False

        ' The daemon can't be started while the task runs.
        butDaemon.Enabled = False

        gbCompany.Enabled = False
        gbWarehouse.Enabled = False

        ' Read on the UI thread before the worker starts, because controls must not be touched
        ' from DoWork; the closure captures this value.
        Dim ssServer As ServerSettings = GetSelectedServer()

        m_bwProcessor.RunWorkerAsync(New Action(Sub()

                                                    ' Using disposes the task even when Init or TaskProc
                                                    ' throws. Init runs first so the task knows its
                                                    ' server before TaskProc does the work.
                                                    Using task As TaskBase = New T
                                                        task.Init(ssServer)
                                                        task.TaskProc()
                                                    End Using

                                                End Sub))

    End Sub

    Private Sub m_bwProcessor_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bwProcessor.DoWork

        ' Runs on a thread-pool thread. BackgroundWorker catches any exception thrown here and
        ' delivers it as e.Error.
        DirectCast(e.Argument, Action).Invoke()

    End Sub

    Private Sub m_bwProcessor_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bwProcessor.RunWorkerCompleted

        ' Raised on the UI thread because the worker was started from it, so touching controls
        ' here is allowed.
        If (e.Error IsNot Nothing) Then

            Log.LogError("Error processing operation", e.Error)

            MsgBox("Error: " & e.Error.GetType.Name & ": " & e.Error.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")

        End If

        ' Controls are re-enabled on both success and failure, ending the lockout that RunTask
        ' began.
        cmbServer.Enabled = True

        butConfig.Enabled = True

        butDaemon.Enabled = True

        gbCompany.Enabled = True
        gbWarehouse.Enabled = True

    End Sub

End Class
