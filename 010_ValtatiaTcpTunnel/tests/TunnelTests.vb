Imports System.Threading

''' <summary>
''' Forwarding through a client-mode and a server-mode tunnel on 127.0.0.1.
''' </summary>
Public Class TunnelTests

    ''' <summary>
    ''' The payload for both tests. Every read below asks for exactly its length, so the tests
    ''' expect each tunnel to pass on as many bytes as it receives, with encryption changing their
    ''' values but not their count.
    ''' </summary>
    Private Shared ReadOnly ms_abytPlain() As Byte = Encoding.ASCII.GetBytes("SELECT 1 -- hello tunnel")

    ''' <summary>
    ''' Client tunnel -> (wire, read and passed on by the test) -> server tunnel -> echo server, and back.
    ''' </summary>
    <Fact>
    Public Sub ClientAndServerTunnelCarryRoundTripEncryptedAndRaiseEvents()
        ' This listener plays the network between the two tunnels. The client tunnel forwards to
        ' its port, so the test can read the ciphertext in the middle and pass it on to the server
        ' tunnel by hand. Port 0 lets the OS pick a free port.
        Dim tlWire As New TcpListener(IPAddress.Loopback, 0)
        tlWire.Start()
        Dim intClientPort As Integer = FreePort(), intServerPort As Integer = FreePort()
        ' The handlers lock each list before adding to it, and WaitFor reads Count from the test
        ' thread.
        Dim lstConnected As New List(Of ConnectionEventArgs), lstDisconnected As New List(Of ConnectionEventArgs)

        ' Both tunnels use "key-one". The server tunnel forwards to the echo server, and the
        ' client tunnel forwards to the wire listener above.
        Using esEcho As New EchoServer(),
              tServer As New Tunnel(IPAddress.Loopback, intServerPort, "127.0.0.1", esEcho.Port, "key-one", ConnectionMode.Server),
              tClient As New Tunnel(IPAddress.Loopback, intClientPort, "127.0.0.1", CType(tlWire.LocalEndpoint, IPEndPoint).Port, "key-one", ConnectionMode.Client)
            AddHandler tClient.Connected, Sub(sender, e)
                                              SyncLock lstConnected
                                                  lstConnected.Add(e)
                                              End SyncLock
                                          End Sub
            AddHandler tClient.Disconnected, Sub(sender, e)
                                                 SyncLock lstDisconnected
                                                     lstDisconnected.Add(e)
                                                 End SyncLock
                                             End Sub

            ' The bytes written here wait in socket buffers until the test accepts the client
            ' tunnel's outgoing connection on the next lines.
            Using tcApp As New TcpClient("127.0.0.1", intClientPort)
                tcApp.GetStream.Write(ms_abytPlain, 0, ms_abytPlain.Length)

                ' Opening tcToServer makes the server tunnel connect on to the echo server.
                Using tcWire As TcpClient = tlWire.AcceptTcpClient(), tcToServer As New TcpClient("127.0.0.1", intServerPort)
                    ' The client tunnel's output must differ from the plain text while keeping its
                    ' length.
                    Dim abytCipher() As Byte = ReadExactly(tcWire.GetStream, ms_abytPlain.Length)
                    Assert.NotEqual(ms_abytPlain, abytCipher)

                    ' The server tunnel decrypts this for the echo server, and the echo comes back
                    ' re-encrypted on the same connection.
                    tcToServer.GetStream.Write(abytCipher, 0, abytCipher.Length)
                    Dim abytReplyCipher() As Byte = ReadExactly(tcToServer.GetStream, ms_abytPlain.Length)
                    Assert.NotEqual(ms_abytPlain, abytReplyCipher)
                    ' This is checked only after the reply has been read. EchoLoop records the
                    ' bytes before echoing them, so Received already holds them at this point.
                    Assert.Equal(ms_abytPlain, esEcho.Received)

                    ' The reply goes back over the wire, and the client tunnel must turn it into
                    ' the original plain text for the app.
                    tcWire.GetStream.Write(abytReplyCipher, 0, abytReplyCipher.Length)
                    Assert.Equal(ms_abytPlain, ReadExactly(tcApp.GetStream, ms_abytPlain.Length))

                    ' The test expects Connected to carry the app's own endpoint as the source and
                    ' the wire listener as the destination.
                    Assert.True(WaitFor(Function() lstConnected.Count = 1))
                    Assert.Equal(CType(tcApp.Client.LocalEndPoint, IPEndPoint).Port, lstConnected(0).SourceEndPoint.Port)
                    Assert.Equal(CType(tlWire.LocalEndpoint, IPEndPoint).Port, lstConnected(0).DestEndPoint.Port)

                    ' Closing the app side should make the client tunnel raise Disconnected with
                    ' the same source endpoint that Connected reported.
                    tcApp.Close()
                    Assert.True(WaitFor(Function() lstDisconnected.Count >= 1))
                    Assert.Equal(lstConnected(0).SourceEndPoint, lstDisconnected(0).SourceEndPoint)
                End Using
            End Using
        End Using
        ' tlWire is not part of the Using block, so it is stopped here by hand.
        tlWire.Stop()
    End Sub

    <Fact>
    Public Sub WrongKeyGivesGarbage()
        ' Here the client tunnel connects straight to the server tunnel, with no wire in between,
        ' and the two tunnels hold different keys.
        Dim intClientPort As Integer = FreePort(), intServerPort As Integer = FreePort()

        Using esEcho As New EchoServer(),
              tServer As New Tunnel(IPAddress.Loopback, intServerPort, "127.0.0.1", esEcho.Port, "key-one", ConnectionMode.Server),
              tClient As New Tunnel(IPAddress.Loopback, intClientPort, "127.0.0.1", intServerPort, "key-two", ConnectionMode.Client),
              tcApp As New TcpClient("127.0.0.1", intClientPort)
            tcApp.GetStream.Write(ms_abytPlain, 0, ms_abytPlain.Length)
            ' Waits for the echo; its content is not checked because the same wrong key applied on the way
            ' back cancels out what it did on the way in.
            ReadExactly(tcApp.GetStream, ms_abytPlain.Length)

            ' The echo server gets the same number of bytes, but not the plain text.
            Assert.Equal(ms_abytPlain.Length, esEcho.Received.Length)
            Assert.NotEqual(ms_abytPlain, esEcho.Received)
        End Using
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Binds port 0 so the OS assigns a port, reads that port, then releases it so a tunnel can
    ''' bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim tlProbe As New TcpListener(IPAddress.Loopback, 0)
        tlProbe.Start()
        FreePort = CType(tlProbe.LocalEndpoint, IPEndPoint).Port
        tlProbe.Stop()
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked for, so the loop runs until intCount bytes
    ''' have arrived. A read of 0 means the peer closed, which becomes EndOfStreamException. The
    ''' 10-second ReadTimeout keeps a stalled tunnel from hanging the test.
    ''' </summary>
    Private Shared Function ReadExactly(sSource As Stream, intCount As Integer) As Byte()
        Dim abytData(intCount - 1) As Byte
        Dim intDone As Integer = 0
        sSource.ReadTimeout = 10000
        Do While intDone < intCount
            Dim intRead As Integer = sSource.Read(abytData, intDone, intCount - intDone)
            If intRead = 0 Then Throw New EndOfStreamException()
            intDone += intRead
        Loop
        Return abytData
    End Function

    ''' <summary>
    ''' Polls every 50 ms for up to 10 seconds. The final call reports the condition as it stands at
    ''' the end, so a condition met right at the deadline still passes.
    ''' </summary>
    Private Shared Function WaitFor(fnCondition As Func(Of Boolean)) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(10)
        Do Until fnCondition() OrElse Date.Now > dtEnd
            Thread.Sleep(50)
        Loop
        Return fnCondition()
    End Function

    ''' <summary>
    ''' A TCP echo server on 127.0.0.1 that keeps what it received.
    ''' </summary>
    Private Class EchoServer
        Implements IDisposable

        Private ReadOnly m_tlListener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Holds everything any connection sent, in arrival order. Connection threads append to it
        ''' while the test reads it, so every access locks it.
        ''' </summary>
        Private ReadOnly m_msReceived As New MemoryStream()

        Public Sub New()
            m_tlListener.Start()
            ' Background threads do not keep the process alive, and AcceptLoop never returns on
            ' its own while the listener runs.
            Dim thAccept As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
            thAccept.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(m_tlListener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public ReadOnly Property Received As Byte()
            Get
                SyncLock m_msReceived
                    Return m_msReceived.ToArray()
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Accepts until AcceptTcpClient throws, which happens once Dispose stops the listener. The
        ''' empty Catch then ends the thread without an error.
        ''' </summary>
        Private Sub AcceptLoop()
            Try
                Do
                    Dim tcClient As TcpClient = m_tlListener.AcceptTcpClient()
                    Dim thClient As New Thread(Sub() EchoLoop(tcClient)) With {.IsBackground = True}
                    thClient.Start()
                Loop
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Each connection gets its own thread. It reads chunks of up to 4096 bytes, records each
        ''' one, then writes it back. A read of 0 ends the loop, and Using closes the client.
        ''' </summary>
        Private Sub EchoLoop(tcClient As TcpClient)
            Dim abytBuffer(4095) As Byte
            Try
                Using tcClient
                    Do
                        Dim intRead As Integer = tcClient.GetStream.Read(abytBuffer, 0, abytBuffer.Length)
                        If intRead = 0 Then Exit Do
                        SyncLock m_msReceived
                            m_msReceived.Write(abytBuffer, 0, intRead)
                        End SyncLock
                        tcClient.GetStream.Write(abytBuffer, 0, intRead)
                    Loop
                End Using
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Only the listener is stopped here; each connection thread ends when its peer closes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_tlListener.Stop()
        End Sub
    End Class

#End Region

End Class
