' Drives Modbus over a serial port as a ModbusBase transport. The constructor builds the
' SerialPort and precomputes an inter-frame silence from the line settings. Send writes a frame
' and then sleeps for that silence, and Read blocks until the requested byte count arrives. Open
' must come before Send, which throws otherwise. Dispose closes the port, releases it and clears
' the field.
Imports System.IO.Ports
Imports System.Threading

Namespace Hardware.Modbus

    Public Class ModbusSerial
        Inherits ModbusBase
        Implements IDisposable
#Region "Const"
        'Default values
        Const MODBUS_GAP_CHARS As Single = 3.5 'Default gap between two Modbus messages in chars
        ''' <summary>
        ''' Floor for the gap: at high baud rates 3.5 character times falls below it, e.g. 38400
        ''' baud 8N1 gives about 0.91 ms, so 1.75 ms is used.
        ''' </summary>
        Const MODBUS_GAP_MIN_MS As Single = 1.75 'Minimum gap between two Modbus messages in ms

#End Region
#Region "Private fields"
        Private _port As SerialPort
        ''' <summary>
        ''' Silence in ms kept after each sent frame; set once in the full constructor.
        ''' </summary>
        Private ReadOnly _modbusGapMs As Single
        Private _disposed As Boolean
#End Region
#Region "Properties"
#End Region
#Region "Constructors"
        ''' <summary>
        ''' The shorter overloads fill in 8 data bits, one stop bit, no parity and no handshake;
        ''' this one also uses 9600 baud.
        ''' </summary>
        Public Sub New(ByVal portName As String)
            Me.New(portName, 9600, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One, False, False, False)
        End Sub
        Public Sub New(ByVal portName As String, ByVal baudRate As Integer)
            Me.New(portName, baudRate, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One, False, False, False)
        End Sub
        Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity)
            Me.New(portName, baudRate, parity, 8, System.IO.Ports.StopBits.One, False, False, False)
        End Sub
        Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity, ByVal dataBits As Integer)
            Me.New(portName, baudRate, parity, dataBits, System.IO.Ports.StopBits.One, False, False, False)
        End Sub
        Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity, ByVal dataBits As Integer, ByVal stopBits As System.IO.Ports.StopBits)
            Me.New(portName, baudRate, parity, dataBits, stopBits, False, False, False)
        End Sub
        Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity, ByVal dataBits As Integer, ByVal stopBits As System.IO.Ports.StopBits, ByVal rtsCts As Boolean, ByVal dsrDtr As Boolean, ByVal xOnXOff As Boolean)
            ' Example: 9600 baud 8N1 is 10 bits per character, about 1.042 ms; times 3.5 this
            ' gives about 3.65 ms, which exceeds the floor and is kept.
            _modbusGapMs = GetCharLengthMs(baudRate, parity, dataBits, stopBits) * MODBUS_GAP_CHARS 'Assume a gap of 3.5 chars between two Modbus messages
            _modbusGapMs = Math.Max(_modbusGapMs, MODBUS_GAP_MIN_MS)
            _port = New SerialPort(portName, baudRate, parity, dataBits, stopBits)
            _port.RtsEnable = rtsCts
            _port.DtrEnable = dsrDtr
            ' The two Handshake flags are OR-ed, so rtsCts plus xOnXOff yields
            ' RequestToSendXOnXOff; RtsEnable and DtrEnable mirror the flags as well.
            _port.Handshake = (If(rtsCts, Handshake.RequestToSend, Handshake.None) Or If(xOnXOff, Handshake.XOnXOff, Handshake.None))
        End Sub
#End Region
#Region "Public methods"
        Public Overrides Sub Open()
            If _port IsNot Nothing AndAlso Not _port.IsOpen Then
                _port.Open()
            End If
        End Sub
        Public Overrides Sub Close()
            If _port IsNot Nothing AndAlso _port.IsOpen Then
                _port.Close()
            End If
        End Sub

#End Region
#Region "Abstract ModbusBase methods"
        ''' <summary>
        ''' Throws when the port is closed rather than opening it. The sleep rounds the gap up to
        ''' whole ms, so 3.65 ms becomes a 4 ms pause.
        ''' </summary>
        Protected Overrides Sub Send(ByVal messageBytes() As Byte)
            If Not _port.IsOpen Then
                Throw New InvalidOperationException("Cannot send data; port is not open")
            Else
                'Send message
                _port.Write(messageBytes, 0, messageBytes.Length)
                'Wait min length of silence between two messages 
                Thread.Sleep(CInt(Math.Ceiling(_modbusGapMs)))
            End If
        End Sub
        Protected Overrides Sub Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, timeoutMs As Integer)
            'Read in loop
            _port.ReadTimeout = timeoutMs
            ' A serial read may return fewer bytes than asked, so the loop advances offset and
            ' shrinks count until all requested bytes are in. The timeout applies to each Read
            ' call, not to the whole loop.
            Do
                Dim BytesRead As Integer = _port.Read(buffer, offset, count)
                If BytesRead = 0 Then
                    Throw New TimeoutException("Did not receive data in the alotted time")
                End If
                offset = offset + BytesRead
                count = count - BytesRead
            Loop While count > 0
        End Sub
        ''' <summary>
        ''' Drops any bytes waiting in the input buffer; does nothing if the port is missing or
        ''' closed.
        ''' </summary>
        Protected Overrides Sub ClearReceiveBuffer()
            If _port IsNot Nothing AndAlso _port.IsOpen Then
                _port.DiscardInBuffer()
            End If
        End Sub
#End Region
#Region "Private methods"
        ''' <summary>
        ''' Character time in ms is the start bit, the data bits, one parity bit unless Parity.None,
        ''' plus the stop bits. StopBits.None matches no case and adds nothing.
        ''' </summary>
        Private Shared Function GetCharLengthMs(ByVal baudRate As Integer, ByVal parity As System.IO.Ports.Parity, ByVal dataBits As Integer, ByVal stopBits As System.IO.Ports.StopBits) As Single
            ' One start bit. Any parity other than Parity.None adds one bit.
            Dim totalLengthInBits As Single = 1 + dataBits + If(parity = System.IO.Ports.Parity.None, 0, 1) 'One start bit
            Select Case stopBits
                Case System.IO.Ports.StopBits.One
                    totalLengthInBits += 1
                Case System.IO.Ports.StopBits.Two
                    totalLengthInBits += 2
                Case System.IO.Ports.StopBits.OnePointFive
                    totalLengthInBits += 1.5
            End Select
            Return totalLengthInBits / baudRate * 1000 'Result in ms
        End Function
#End Region
#Region "Dispose and finalise"
        ''' <summary>
        ''' Runs once because of _disposed, and only the disposing path touches the port. Afterwards
        ''' _port is Nothing, so Open, Close and ClearReceiveBuffer return without acting.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                If disposing Then

                    ' Dispose managed state (managed objects) and free unmanaged resources are explicitly called
                    Close()
                    If Not IsNothing(_port) Then
                        _port.Dispose()
                    End If
                    _port = Nothing
                End If

                ' There are no unmanaged resources to release, but
                ' if we add them, they need to be released here.
                _disposed = True
            End If
        End Sub

#Region "IDisposable Support"
        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region
    End Class
End Namespace
