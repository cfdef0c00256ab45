Imports System.Net
Imports System.Net.Sockets


''' <summary>
''' Listens on the bind address and, for each accepted client, opens a new connection to the forward
''' host and pairs the two in a Connection. The mode decides which of the two is wrapped by the
''' Connection's ChachaStream. Connections are tracked in a list so Dispose can close them all.
''' </summary>
Public Class Tunnel
    Implements IDisposable

    Public Event Connected As EventHandler(Of ConnectionEventArgs)
    Public Event Disconnected As EventHandler(Of ConnectionEventArgs)

    ' front-end parameters
    Private m_iaBindAddress As IPAddress
    Private m_intBindPort As Integer
    ' back-end params
    Private m_strForwardHost As String
    Private m_intForwardPort As Integer
    ' security
    Private m_strSharedKey As String
    ' basic classification
    Private m_cmMode As ConnectionMode
    Private m_tlListener As TcpListener
    Private m_acConnectCallback As AsyncCallback
    ''' <summary>
    ''' Guarded by SyncLock on the list itself.
    ''' </summary>
    Private m_lstConnections As New List(Of Connection)
    ''' <summary>
    ''' Cleared by Dispose, so accept callbacks that run afterwards do nothing and post no further
    ''' accept.
    ''' </summary>
    Private m_blnRunning As Boolean

    Private m_blnDisposed As Boolean

    ''' <summary>
    ''' The listener starts immediately, so constructing an instance claims the port, and Start
    ''' throws if the port is taken. Dispose releases it.
    ''' </summary>
    Public Sub New(iaBindAddress As IPAddress,
                   intBindPort As Integer,
                   strForwardHost As String,
                   intForwardPort As Integer,
                   strSharedKey As String,
                   cmMode As ConnectionMode)

        m_iaBindAddress = iaBindAddress
        m_intBindPort = intBindPort
        m_strForwardHost = strForwardHost
        m_intForwardPort = intForwardPort
        m_strSharedKey = strSharedKey
        m_cmMode = cmMode

        Logging.Log.LogInfo("Tunnel starting")
        m_acConnectCallback = AddressOf OnConnection

        m_blnRunning = True
        m_tlListener = New TcpListener(m_iaBindAddress, m_intBindPort)
        m_tlListener.Start()
        m_tlListener.BeginAcceptTcpClient(m_acConnectCallback, Nothing)

        Logging.Log.LogInfo("Tunnel started")
    End Sub
    ''' <summary>
    ''' Connects to the forward host before completing the accept. If that fails, the incoming
    ''' client is accepted and closed at once. The next accept is posted only after this work, so at
    ''' most one accept is pending.
    ''' </summary>
    Private Sub OnConnection(ByVal ar As IAsyncResult)
        Dim iaForwardAddress As IPAddress
        Dim tcForwardClient As TcpClient = Nothing, tcIncomingClient As TcpClient
        Dim cConnection As Connection = Nothing

        If m_tlListener IsNot Nothing AndAlso m_blnRunning Then
            ' the forwarding destination is expected to be persistently connected so set it up as a long running connection
            Try
                iaForwardAddress = ResolveHost(m_strForwardHost) ' DNS name? ... resolve
                tcForwardClient = New TcpClient()
                ' Connect is synchronous, so this callback blocks while connecting, and no new
                ' client is accepted meanwhile.
                tcForwardClient.Connect(iaForwardAddress, m_intForwardPort)
            Catch ex As Exception
                Logging.Log.LogWarning($"New incomming connection, but failed to connect to forward destination. {ex.GetType.Name}: {ex.Message}")
                Try
                    Try
                        tcForwardClient?.Dispose()
                    Catch
                    End Try
                Finally
                    tcForwardClient = Nothing
                End Try
            End Try

            ' setup newly received connection
            If tcForwardClient IsNot Nothing Then
                Try
                    tcIncomingClient = m_tlListener.EndAcceptTcpClient(ar)

                    ' In Server mode the incoming client is the wrapped, remote side. In any other
                    ' mode the forward client is wrapped and the incoming client is relayed raw.
                    ' The handler is attached before Begin so early drops are reported.
                    If m_cmMode = ConnectionMode.Server Then
                        cConnection = New Connection(tcIncomingClient, tcForwardClient, m_strSharedKey)
                    Else
                        cConnection = New Connection(tcForwardClient, tcIncomingClient, m_strSharedKey)
                    End If

                    ' configure event handlers
                    AddHandler cConnection.ConnectionDropped, AddressOf OnConnectionDropped

                    ' register connection
                    RegisterConnection(cConnection)

                    ' go
                    cConnection.Begin()

                    ' log
                    Logging.Log.LogInfo($"Connection opened. {tcIncomingClient.Client.RemoteEndPoint} -> {tcForwardClient.Client.RemoteEndPoint}")
                    ' Event arguments are always in incoming-then-forward order.
                    RaiseEvent Connected(Me, New ConnectionEventArgs(tcIncomingClient.Client.RemoteEndPoint, tcForwardClient.Client.RemoteEndPoint))
                Catch ex As Exception
                    ' Disposing the Connection raises ConnectionDropped, whose handler removes it.
                    ' The explicit RemoveConnection only matters if that did not happen, and it is
                    ' a no-op otherwise because it checks Contains.
                    Logging.Log.LogWarning($"New incomming connection, but failed to provide tunnel. {ex.GetType.Name}: {ex.Message}")
                    Try : cConnection?.Dispose() : Catch : End Try
                    Try
                        If cConnection IsNot Nothing Then RemoveConnection(cConnection)
                    Catch
                    End Try
                End Try
            Else
                ' reject the incoming connection
                Try
                    ' Completing the accept and closing it ends the waiting client's connection
                    ' instead of leaving it queued.
                    m_tlListener.EndAcceptTcpClient(ar).Close()
                Catch
                End Try
            End If

            ' prime next connection
            m_tlListener?.BeginAcceptTcpClient(m_acConnectCallback, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Reports endpoints in the same incoming-then-forward order as Connected: in Server mode the
    ''' remote endpoint is the incoming one, otherwise the local one. Exceptions are swallowed so
    ''' they don't reach the Connection's read callback.
    ''' </summary>
    Private Sub OnConnectionDropped(ByVal cConnection As Connection)
        Try
            If m_cmMode = ConnectionMode.Server Then
                Logging.Log.LogInfo($"Connection closed. {cConnection.RemoteEndpoint} -> {cConnection.LocalEndpoint}")
                RaiseEvent Disconnected(Me, New ConnectionEventArgs(cConnection.RemoteEndpoint, cConnection.LocalEndpoint))
            Else
                Logging.Log.LogInfo($"Connection closed. {cConnection.LocalEndpoint} -> {cConnection.RemoteEndpoint}")
                RaiseEvent Disconnected(Me, New ConnectionEventArgs(cConnection.LocalEndpoint, cConnection.RemoteEndpoint))
            End If

            RemoveConnection(cConnection)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The list is copied and cleared under the lock, and each connection is disposed outside it.
    ''' Socket teardown and the dropped handlers therefore don't hold up other threads, and
    ''' RemoveConnection then finds nothing to remove.
    ''' </summary>
    Private Sub KillAllConnections()
        Dim acConnections() As Connection

        SyncLock m_lstConnections
            acConnections = m_lstConnections.ToArray
            m_lstConnections.Clear()
        End SyncLock

        For Each cConnection As Connection In acConnections
            Try : cConnection.Dispose() : Catch : End Try
        Next cConnection
    End Sub

    Private Sub RegisterConnection(cConnection As Connection)
        SyncLock m_lstConnections
            If Not m_lstConnections.Contains(cConnection) Then m_lstConnections.Add(cConnection)
        End SyncLock
    End Sub

    Private Sub RemoveConnection(cConnection As Connection)
        SyncLock m_lstConnections
            If m_lstConnections.Contains(cConnection) Then m_lstConnections.Remove(cConnection)
        End SyncLock
    End Sub

    ''' <summary>
    ''' An IP literal is used as is. Otherwise DNS is queried on every connection, the first IPv4
    ''' address is preferred, and the first address of any family is the fallback, e.g. for an
    ''' IPv6-only host. An empty result throws.
    ''' </summary>
    Private Function ResolveHost(strHost As String) As IPAddress
        Dim ret As IPAddress
        Dim ip As IPAddress = IPAddress.Any

        If IPAddress.TryParse(strHost, ip) Then
            ret = ip
        Else
            Dim hosts As IPHostEntry = Dns.GetHostEntry(strHost)
            If hosts.AddressList.Length > 0 Then
                For Each ipa As IPAddress In hosts.AddressList
                    If ipa.AddressFamily = AddressFamily.InterNetwork Then
                        ret = ipa
                        Exit For
                    End If
                Next ipa
                If ret Is Nothing Then ret = hosts.AddressList(0)
            Else
                Throw New ApplicationException("Unable to resolve remote host name.")
            End If
        End If

        Return ret
    End Function
    ''' <summary>
    ''' The running flag is cleared before the listener is stopped, so the accept callback that Stop
    ''' triggers skips its work. The listener stops before connections are killed, so new clients
    ''' are no longer accepted while the list is emptied.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then
                m_blnRunning = False
                Logging.Log.LogInfo("Tunnel stopping")
                Try : m_tlListener?.Stop() : Catch : Finally : m_tlListener = Nothing : End Try
                Try : KillAllConnections() : Catch : End Try
                Logging.Log.LogInfo("Tunnel stopped")
            End If

            m_blnDisposed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
