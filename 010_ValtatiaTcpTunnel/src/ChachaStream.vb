Imports System.IO
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Parameters

''' <summary>
''' Wraps a stream so that what is written to it is ChaCha encrypted and what is read from it is
''' decrypted. Reading and writing each keep their own keystream, started from the same key and IV,
''' so two ends built with the same key understand each other.
''' </summary>
Public Class ChachaStream
    Inherits Stream

    Private m_sBase As Stream
    Private m_ceRead As ChaChaEngine
    Private m_ceWrite As ChaChaEngine

    ' buffer and offset of the read that BeginRead started, decrypted in EndRead
    Private m_abytReadBuffer() As Byte
    Private m_intReadOffset As Integer

    ''' <summary>
    ''' Creates the stream over sBase with a 32 byte key, an 8 byte IV and the number of ChaCha rounds.
    ''' </summary>
    Public Sub New(sBase As Stream, abytKey() As Byte, abytIV() As Byte, intRounds As Integer)
        m_sBase = sBase
        m_ceRead = CreateEngine(abytKey, abytIV, intRounds)
        m_ceWrite = CreateEngine(abytKey, abytIV, intRounds)
    End Sub

    Private Shared Function CreateEngine(abytKey() As Byte, abytIV() As Byte, intRounds As Integer) As ChaChaEngine
        Dim ceEngine As New ChaChaEngine(intRounds)
        ceEngine.Init(True, New ParametersWithIV(New KeyParameter(abytKey), abytIV))
        Return ceEngine
    End Function

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return m_sBase IsNot Nothing AndAlso m_sBase.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return m_sBase IsNot Nothing AndAlso m_sBase.CanWrite
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Overrides Function Seek(lngOffset As Long, soOrigin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(lngValue As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Flush()
        m_sBase.Flush()
    End Sub

    Public Overrides Function Read(abytBuffer() As Byte, intOffset As Integer, intCount As Integer) As Integer
        Dim intLength As Integer = m_sBase.Read(abytBuffer, intOffset, intCount)
        Decrypt(abytBuffer, intOffset, intLength)
        Return intLength
    End Function

    ''' <summary>
    ''' Starts a read on the underlying stream; EndRead decrypts what arrived. One read at a time.
    ''' </summary>
    Public Overrides Function BeginRead(abytBuffer() As Byte, intOffset As Integer, intCount As Integer, acCallback As AsyncCallback, objState As Object) As IAsyncResult
        m_abytReadBuffer = abytBuffer
        m_intReadOffset = intOffset
        Return m_sBase.BeginRead(abytBuffer, intOffset, intCount, acCallback, objState)
    End Function

    Public Overrides Function EndRead(arResult As IAsyncResult) As Integer
        Dim intLength As Integer = m_sBase.EndRead(arResult)
        Decrypt(m_abytReadBuffer, m_intReadOffset, intLength)
        Return intLength
    End Function

    Private Sub Decrypt(abytBuffer() As Byte, intOffset As Integer, intLength As Integer)
        If intLength > 0 Then
            SyncLock m_ceRead
                m_ceRead.ProcessBytes(abytBuffer, intOffset, intLength, abytBuffer, intOffset)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Encrypts a copy of the data, leaving the caller's buffer as it was, and writes it on.
    ''' </summary>
    Public Overrides Sub Write(abytBuffer() As Byte, intOffset As Integer, intCount As Integer)
        Dim abytCipher(intCount - 1) As Byte
        SyncLock m_ceWrite
            m_ceWrite.ProcessBytes(abytBuffer, intOffset, intCount, abytCipher, 0)
            m_sBase.Write(abytCipher, 0, intCount)
        End SyncLock
    End Sub

    Protected Overrides Sub Dispose(blnDisposing As Boolean)
        Try
            If blnDisposing Then m_sBase?.Close()
        Finally
            MyBase.Dispose(blnDisposing)
        End Try
    End Sub
End Class
