Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography

''' <summary>
''' Relays bytes both ways between two TCP clients: the remote client is read and written through a
''' ChachaStream built from the shared key, and the local client through its raw NetworkStream. Each
''' direction runs its own chain of asynchronous reads, and a close or failure on either side tears
''' down both.
''' </summary>
Public Class Connection
    Implements IDisposable

    ''' <summary>
    ''' Each read moves at most this many bytes before the next read in that direction is posted.
    ''' </summary>
    Private Const BUFFER_SIZE As Integer = 8192

    ''' <summary>
    ''' Raised at most once per instance, because only the first DropConnection call finds the
    ''' streams still set.
    ''' </summary>
    Public Event ConnectionDropped(ByVal cConnection As Connection)

    Private m_tcRemoteClient As TcpClient
    Private m_epRemoteEndpoint As IPEndPoint
    Private m_nsRemoteStream As NetworkStream
    Private m_cRemoteCrypt As ChachaStream
    ''' <summary>
    ''' Only one remote read is outstanding at a time, so this buffer can be reused by each read in
    ''' the chain.
    ''' </summary>
    Private m_abytRemoteBuffer(BUFFER_SIZE - 1) As Byte
    Private m_acRemoteReadCallback As AsyncCallback

    Private m_tcLocalClient As TcpClient
    Private m_epLocalEndpoint As IPEndPoint
    Private m_nsLocalStream As NetworkStream
    Private m_abytLocalBuffer(BUFFER_SIZE - 1) As Byte
    Private m_acLocalReadCallback As AsyncCallback

    ''' <summary>
    ''' Fixed salt shared by every instance, so two ends given the same key string derive identical
    ''' key and IV bytes.
    ''' </summary>
    Private Shared ReadOnly ms_abytSalt() As Byte = New Byte() {&H0, &H1, &H2, &H3, &H4, &H5, &H6, &H7}
    ''' <summary>
    ''' Serialises teardown between the two read callbacks and Dispose, and decides which caller
    ''' raises ConnectionDropped.
    ''' </summary>
    Private ReadOnly m_oDropLock As New Object

    Private m_blnDisposed As Boolean
    Public ReadOnly Property RemoteEndpoint As IPEndPoint
        Get
            Return m_epRemoteEndpoint
        End Get
    End Property
    Public ReadOnly Property LocalEndpoint As IPEndPoint
        Get
            Return m_epLocalEndpoint
        End Get
    End Property
    ''' <summary>
    ''' Takes ownership of both clients. The endpoints are captured here because the clients are set
    ''' to Nothing on drop, and the endpoint properties must stay readable for ConnectionDropped
    ''' handlers. Nothing is read until Begin.
    ''' </summary>
    Public Sub New(tcRemoteClient As TcpClient, tcLocalClient As TcpClient, strSharedKey As String)
        m_tcRemoteClient = tcRemoteClient
        m_epRemoteEndpoint = tcRemoteClient.Client.RemoteEndPoint
        m_nsRemoteStream = m_tcRemoteClient.GetStream
        m_cRemoteCrypt = CreateCryptStream(m_nsRemoteStream, strSharedKey)

        m_tcLocalClient = tcLocalClient
        m_epLocalEndpoint = tcLocalClient.Client.RemoteEndPoint
        m_nsLocalStream = m_tcLocalClient.GetStream

        ' Delegates are created once and reused by every re-posted read.
        m_acRemoteReadCallback = AddressOf OnRemoteRead
        m_acLocalReadCallback = AddressOf OnLocalRead
    End Sub
    ''' <summary>
    ''' Starts both read chains. ConnectionDropped handlers should be attached first, since either
    ''' chain may drop at once.
    ''' </summary>
    Public Sub Begin()
        m_cRemoteCrypt.BeginRead(m_abytRemoteBuffer, 0, m_abytRemoteBuffer.Length, m_acRemoteReadCallback, Nothing)
        m_nsLocalStream.BeginRead(m_abytLocalBuffer, 0, m_abytLocalBuffer.Length, m_acLocalReadCallback, Nothing)
    End Sub
    ''' <summary>
    ''' Both values come from one PBKDF2 output: consecutive GetBytes calls continue it, so the 8 IV
    ''' bytes follow the 32 key bytes.
    ''' </summary>
    Private Function CreateCryptStream(sSource As Stream, strSharedKey As String) As ChachaStream
        Dim abytKey() As Byte
        Dim abytIV() As Byte
        Using rdb As New Rfc2898DeriveBytes(strSharedKey, ms_abytSalt)
            abytKey = rdb.GetBytes(32)
            abytIV = rdb.GetBytes(8)
        End Using

        Return New ChachaStream(sSource, abytKey, abytIV, 20)
    End Function

    ''' <summary>
    ''' Remote-to-local leg. Finally runs on every path, including the Return after a drop. Once
    ''' DropConnection has cleared the field, the null-conditional stops any further read from being
    ''' posted.
    ''' </summary>
    Private Sub OnRemoteRead(ar As IAsyncResult)
        Try
            If m_cRemoteCrypt Is Nothing Then Return
            Dim intLength As Integer = m_cRemoteCrypt.EndRead(ar)
            ' A zero-length read means the peer closed its side; that ends both directions.
            If intLength = 0 Then
                DropConnection()
                Return
            End If

            ' The synchronous write holds this callback until the local side accepts the data, so
            ' the next remote read waits for it.
            m_nsLocalStream.Write(m_abytRemoteBuffer, 0, intLength)
        Catch ex As Exception
            DropConnection()
        Finally
            m_cRemoteCrypt?.BeginRead(m_abytRemoteBuffer, 0, m_abytRemoteBuffer.Length, m_acRemoteReadCallback, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Local-to-remote leg, mirroring OnRemoteRead.
    ''' </summary>
    Private Sub OnLocalRead(ar As IAsyncResult)
        Try
            If m_nsLocalStream Is Nothing Then Return
            Dim intLength As Integer = m_nsLocalStream.EndRead(ar)
            If intLength = 0 Then
                DropConnection()
                Return
            End If

            ' Local bytes always leave through the ChachaStream, never straight onto the remote
            ' socket.
            m_cRemoteCrypt.Write(m_abytLocalBuffer, 0, intLength)
        Catch ex As Exception
            DropConnection()
        Finally
            m_nsLocalStream?.BeginRead(m_abytLocalBuffer, 0, m_abytLocalBuffer.Length, m_acLocalReadCallback, Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Closes the ChachaStream, the remote network stream, the remote client, then the local stream
    ''' and client. Each step is in its own Try so one failure doesn't skip the rest. Each field is
    ''' cleared in Finally so the callbacks see Nothing.
    ''' </summary>
    Private Sub DropConnection()
        Dim blnWasConnected As Boolean

        SyncLock m_oDropLock
        ' internet facing stream
        Try
            m_cRemoteCrypt?.Close()
            m_cRemoteCrypt?.Dispose()
        Catch
        Finally
            m_cRemoteCrypt = Nothing
        End Try

        Try
            ' Computed under the lock, so when both callbacks fail together, the second finds both
            ' streams Nothing and raises no event.
            blnWasConnected = m_nsRemoteStream IsNot Nothing
            m_nsRemoteStream?.Close()
            m_nsRemoteStream?.Dispose()
        Catch
        Finally
            m_nsRemoteStream = Nothing
        End Try

        Try
            m_tcRemoteClient?.Close()
            m_tcRemoteClient?.Dispose()
        Catch
        Finally
            m_tcRemoteClient = Nothing
        End Try

        ' store side
        Try
            blnWasConnected = blnWasConnected Or (m_nsLocalStream IsNot Nothing)
            m_nsLocalStream?.Close()
            m_nsLocalStream?.Dispose()
        Catch
        Finally
            m_nsLocalStream = Nothing
        End Try

        Try
            m_tcLocalClient?.Close()
            m_tcLocalClient?.Dispose()
        Catch
        Finally
            m_tcLocalClient = Nothing
        End Try
        End SyncLock

        ' Raised outside the lock so the handler doesn't run while holding m_oDropLock.
        If blnWasConnected Then
            RaiseEvent ConnectionDropped(Me)
        End If
    End Sub
    ''' <summary>
    ''' The class declares no finalizer, so only the disposing path does any work.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not m_blnDisposed Then
            If disposing Then
                DropConnection()
            End If

            m_blnDisposed = True
        End If
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
