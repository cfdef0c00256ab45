' A debug window for running the tunnel on-screen, with one menu item that starts or stops a
' Tunnel built from the current Settings. The status strip shows whether the tunnel is online, and
' a list view shows each live forwarded connection. Tunnel events are passed to the UI thread,
' which adds a row when a connection opens and removes the matching row when it closes.
Imports Valtatia.Logging
Imports System.Net

''' <summary>
''' Provides a form for debugging the service application on-screen.
''' </summary>
Public Class frmDebug

    Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click

        Me.Close()

    End Sub

    Private Sub mnuConfigEdit_Click(sender As Object, e As EventArgs) Handles mnuConfigEdit.Click

        Using frm As New frmConfig()
            frm.ShowDialog(Me)
        End Using

    End Sub

    ''' <summary>
    ''' Whether this field is Nothing decides if the menu item starts or stops the tunnel, and
    ''' WithEvents links its events to the handlers below.
    ''' </summary>
    Private WithEvents m_tTunnel As Tunnel

    Private Sub mnuTunnelStartStop_Click(sender As Object, e As EventArgs) Handles mnuTunnelStartStop.Click

        Try
            If m_tTunnel Is Nothing Then
                ' If the constructor throws, the field stays Nothing and the labels are unchanged,
                ' so the next click tries to start again.
                m_tTunnel = New Tunnel(
                    Settings.BindAddress, Settings.BindPort, Settings.ForwardHost, Settings.ForwardPort,
                    Settings.PreSharedKey, Settings.ConnectionMode
                )
                mnuTunnelStartStop.Text = "&Stop Tunnel"
                tsslServiceState.Text = "Tunnel online"
                tsslServiceState.ForeColor = Color.Green
            Else
                ' If Dispose throws, the field is not cleared and the labels still say online, so
                ' the next click tries to stop again.
                m_tTunnel?.Dispose()
                m_tTunnel = Nothing
                mnuTunnelStartStop.Text = "&Start Tunnel"
                tsslServiceState.Text = "Tunnel offline"
                tsslServiceState.ForeColor = Color.Red
            End If
        Catch ex As Exception
            MessageBox.Show(
                Me,
                $"There was an error performing this operation.{vbCrLf}{vbCrLf}{ex.GetType().Name}: {ex.Message}",
                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error
            )
        End Try

    End Sub

    ''' <summary>
    ''' Pairs a connection's endpoints with its list row so that a later disconnect can find the
    ''' row.
    ''' </summary>
    Private Class ConnectionDisplay

        Public ReadOnly Property Source As IPEndPoint
        Public ReadOnly Property Dest As IPEndPoint

        Public ReadOnly Property Item As ListViewItem

        Public Sub New(epSource As IPEndPoint, epDest As IPEndPoint)
            Me.Source = epSource
            Me.Dest = epDest
            Me.Item = New ListViewItem(New String() {
                epSource.ToString(),
                epDest.ToString()
            })
        End Sub

    End Class

    Private Delegate Sub OnConnectionDelegate(epSource As EndPoint, epDest As EndPoint)

    Private Sub OnConnected(epSource As EndPoint, epDest As EndPoint)

        Dim cdNew As New ConnectionDisplay(epSource, epDest)

        ' The Tag points back from the row to its ConnectionDisplay, and OnDisconnected reads it
        ' to compare endpoints.
        cdNew.Item.Tag = cdNew

        lvConnections.Items.Add(cdNew.Item)

    End Sub

    Private Sub OnDisconnected(epSource As IPEndPoint, epDest As IPEndPoint)

        Dim cdTest As ConnectionDisplay

        For Each lvItem As ListViewItem In lvConnections.Items
            cdTest = TryCast(lvItem.Tag, ConnectionDisplay)
            If cdTest IsNot Nothing Then
                If cdTest.Source.Equals(epSource) AndAlso cdTest.Dest.Equals(epDest) Then
                    ' Exiting right after the removal stops the loop from going on over a
                    ' collection that has just changed, and only the first matching row is
                    ' removed.
                    lvConnections.Items.Remove(lvItem)
                    Exit Sub
                End If
            End If
        Next

    End Sub

    Private Sub m_tTunnel_Connected(sender As Object, e As ConnectionEventArgs) Handles m_tTunnel.Connected
        ' BeginInvoke queues the update on the form's thread without making the tunnel's calling
        ' thread wait for it.
        Me.BeginInvoke(New OnConnectionDelegate(AddressOf OnConnected), e.SourceEndPoint, e.DestEndPoint)
    End Sub

    Private Sub m_tTunnel_Disconnected(sender As Object, e As ConnectionEventArgs) Handles m_tTunnel.Disconnected
        Me.BeginInvoke(New OnConnectionDelegate(AddressOf OnDisconnected), e.SourceEndPoint, e.DestEndPoint)
    End Sub

End Class
