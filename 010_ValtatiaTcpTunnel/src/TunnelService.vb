Imports System.ServiceProcess


Public Class TunnelService

    Private m_tTunnel As Tunnel

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Logging.Log.LogInfo("TCP forwarding service starting")
        Try
            m_tTunnel = New Tunnel(Settings.BindAddress, Settings.BindPort, Settings.ForwardHost, Settings.ForwardPort, Settings.PreSharedKey, Settings.ConnectionMode)
        Catch ex As Exception
            Logging.Log.LogError("Failed to start service", ex)
            Throw
        End Try
        Logging.Log.LogInfo("TCP forwarding service started")
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Logging.Log.LogInfo("TCP forwarding service stopping")
        Try
            m_tTunnel?.Dispose()
        Catch
        Finally
            m_tTunnel = Nothing
        End Try
        Logging.Log.LogInfo("TCP forwarding service stopped")
    End Sub
End Class
