Imports System.ServiceProcess

''' <summary>
''' The Windows service: its start and stop drive the sync daemon.
''' </summary>
Public Class WebSync
    Inherits ServiceBase

    Private ReadOnly m_ssdDaemon As New SyncServiceDaemon

    Public Sub New()
        ServiceName = "PlantControlSystemPoDWebSync"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        m_ssdDaemon.OnStart()
    End Sub

    Protected Overrides Sub OnStop()
        m_ssdDaemon.OnStop()
    End Sub
End Class
