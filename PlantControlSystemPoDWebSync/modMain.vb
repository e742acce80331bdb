' Entry point of the sync program. It starts file logging, loads settings (creating a default
' settings file when none exists) and applies the configured log level. It then picks a run mode
' from the command line: a config switch opens the configuration form, a debug switch opens the
' debug form, and with neither it runs as a Windows service. Errors from the chosen mode are
' logged as fatal rather than rethrown.
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports System.Configuration.Install

Public Module modMain
    Private m_fllListener As FileLogListener

    <MTAThread>
    Public Sub Main()
        ' The listener is created before settings exist, at LogLevel.Normal and using the shared
        ' clsSettings.LogPath, so startup and settings-load messages are written; its level is
        ' replaced once settings load.
        m_fllListener = New FileLogListener(LogLevel.Normal, clsSettings.LogPath, "Log")
        Log.AddListener(m_fllListener)
        Log.LogInfo("PoD Web Sync Service")
        Log.LogInfo("Version " & My.Application.Info.Version.ToString)

        Dim blnKeepFile As Boolean

        Try
            Settings = clsSettings.LoadSettings()
        Catch ex As IO.FileNotFoundException
            'Settings do not exist
            Settings = New clsSettings
        Catch ex As Exception
            ' The file is there but can't be read: the error is logged and the file is kept, not
            ' overwritten with the defaults.
            Log.LogError("Failed to load settings, using defaults", ex)
            Settings = New clsSettings
            blnKeepFile = True
        End Try

        ' A missing file is thus created with defaults, and a file that loaded fine is saved back.
        If Not blnKeepFile Then Settings.SaveSettings()
        'Override log level based on settings
        m_fllListener.MinLogLevel = Settings.LogLevel


        Dim blnConfig As Boolean
        Dim blnDebug As Boolean

        ' Switches are matched case-insensitively in both slash and dash forms, so "-CONFIG" also
        ' selects config mode.
        For Each strArg In Environment.GetCommandLineArgs()
            If strArg.ToLower() = "/config" OrElse _
                strArg.ToLower = "-config" Then
                blnConfig = True
            ElseIf strArg.ToLower() = "/debug" OrElse _
                strArg.ToLower = "-debug" Then
                blnDebug = True
            End If
        Next

        Try
            ' When both switches are present, config mode takes priority over debug.
            If blnConfig Then
                RunConfig()
            ElseIf blnDebug Then
                RunDebug()
            Else
                RunService()
            End If
        Catch ex As Exception
            Log.LogFatal("Fatal error!", ex)
        End Try

    End Sub

    Private Sub RunService()
        Log.LogInfo("Running in service mode")

        Dim svcWebSync As New WebSync()

        ' ServiceBase.Run blocks until the service stops and expects the process to have been
        ' started by the Windows service control manager.
        ServiceProcess.ServiceBase.Run(New ServiceProcess.ServiceBase() {svcWebSync})
    End Sub

    Private Sub RunConfig()
        Application.EnableVisualStyles()

        Log.LogInfo("Running in config mode")
        ' Application.Run blocks until the form closes, and the Using block then disposes the
        ' form.
        Using frmConfig As New frmConfig
            Application.Run(frmConfig)
        End Using
    End Sub

    Private Sub RunDebug()
        Application.EnableVisualStyles()

        Log.LogInfo("Running in debug mode")
        Using frmDebug As New frmDebug
            Application.Run(frmDebug)
        End Using
    End Sub

End Module
