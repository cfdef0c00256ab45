Imports System.Runtime.InteropServices
Imports System.Threading
Imports Valtatia.Common.Hardware.Modbus
Imports Valtatia.Common.Hardware.Scale

''' <summary>
''' A load cell answering Modbus RTU on the master side of a pseudo terminal (openpty); the code
''' under test opens the slave side as its serial port. Each request is handed to a reply
''' function, which returns the reply's address, function and data (the CRC is added here), or
''' Nothing for no reply.
''' </summary>
Friend NotInheritable Class FakeLoadCell
    Implements IDisposable

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function openpty(ByRef master As Integer, ByRef slave As Integer, name As IntPtr, termp As IntPtr, winp As IntPtr) As Integer
    End Function
    <DllImport("libc")>
    Private Shared Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Shared Function read(fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Shared Function write(fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")>
    Private Shared Function close(fd As Integer) As Integer
    End Function

    Private ReadOnly m_intMaster As Integer
    Private ReadOnly m_intSlave As Integer
    Private ReadOnly m_thrDevice As Thread

    Public ReadOnly Property PortName As String
    Public ReadOnly Property Requests As New List(Of Byte())
    ''' <summary>
    ''' Given each request (CRC checked and stripped), returns the reply body or Nothing.
    ''' Set CorruptCrc to send a wrong CRC.
    ''' </summary>
    Public Property Reply As Func(Of Byte(), Byte())
    Public Property CorruptCrc As Boolean

    Public Sub New()
        If openpty(m_intMaster, m_intSlave, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero) <> 0 Then
            Throw New IOException("openpty failed: " & Marshal.GetLastWin32Error())
        End If
        PortName = Marshal.PtrToStringAnsi(ptsname(m_intMaster))
        m_thrDevice = New Thread(AddressOf Serve) With {.IsBackground = True}
        m_thrDevice.Start()
    End Sub

    ''' <summary>
    ''' CRC-16/Modbus (reflected polynomial &amp;HA001, start &amp;HFFFF), written out here so the
    ''' framing under test is checked against an independent computation.
    ''' </summary>
    Public Shared Function Crc16(ByVal abytData As IEnumerable(Of Byte)) As UShort
        Dim intCrc As Integer = &HFFFF
        For Each bytValue In abytData
            intCrc = intCrc Xor bytValue
            For intBit = 1 To 8
                intCrc = If((intCrc And 1) <> 0, (intCrc >> 1) Xor &HA001, intCrc >> 1)
            Next
        Next
        Return CUShort(intCrc)
    End Function

    Private Sub Serve()
        ' Every request the scale class sends (functions 02, 04, 05) is eight bytes long.
        Dim abytRequest(7) As Byte
        Do
            Dim intHave = 0
            Do While intHave < 8
                Dim abytChunk(7 - intHave) As Byte
                Dim intRead = CInt(read(m_intMaster, abytChunk, New IntPtr(abytChunk.Length)))
                If intRead <= 0 Then Return
                Array.Copy(abytChunk, 0, abytRequest, intHave, intRead)
                intHave += intRead
            Loop
            Dim abytBody = abytRequest.Take(6).ToArray()
            If Crc16(abytBody) <> (abytRequest(6) Or (CInt(abytRequest(7)) << 8)) Then Continue Do
            SyncLock Requests
                Requests.Add(abytBody)
            End SyncLock
            Dim abytReply = Reply(abytBody)
            If abytReply Is Nothing Then Continue Do
            Dim usCrc = Crc16(abytReply)
            If CorruptCrc Then usCrc = usCrc Xor &H1US
            Dim abytFrame = abytReply.Concat({CByte(usCrc And &HFF), CByte(usCrc >> 8)}).ToArray()
            write(m_intMaster, abytFrame, New IntPtr(abytFrame.Length))
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        close(m_intSlave)
        close(m_intMaster)
    End Sub
End Class

Public Class ScaleModbusTests
    Implements IDisposable

    Private ReadOnly m_device As New FakeLoadCell()
    Private ReadOnly m_port As ModbusSerial
    Private ReadOnly m_scale As LoadCellZemicDSD3

    Public Sub New()
        m_port = New ModbusSerial(m_device.PortName, 9600)
        m_port.Open()
        ' A slow poll rate gives each reply half of it (500 ms) to arrive.
        m_scale = New LoadCellZemicDSD3(m_port) With {.ReadRateMs = 1000}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_scale.Dispose()
        m_port.Dispose()
        m_device.Dispose()
    End Sub

    ''' <summary>
    ''' 18 input registers: gross 123.45, tare 3.45, net 120.00 kg (two decimals, stable),
    ''' division index 2 (5 units).
    ''' </summary>
    Private Shared Function ScaleRegisters(ByVal abytRequest As Byte()) As Byte()
        Dim ausRegisters(17) As UShort
        ausRegisters(1) = 12345 : ausRegisters(3) = 345 : ausRegisters(5) = 12000
        ausRegisters(6) = &H202 : ausRegisters(7) = &H20
        Dim lstReply As New List(Of Byte) From {abytRequest(0), 4, 36}
        For Each usRegister In ausRegisters
            lstReply.Add(CByte(usRegister >> 8))
            lstReply.Add(CByte(usRegister And &HFF))
        Next
        Return lstReply.ToArray()
    End Function

    <Fact>
    Public Sub ReadingIsTakenOverModbusRtu()
        m_device.Reply = AddressOf ScaleRegisters

        Dim srReading = m_scale.TakeReading()

        Assert.Equal(New Byte() {1, 4, 0, 0, 0, 18}, m_device.Requests.Single())
        Assert.Equal(123.45D, srReading.GrossWeightKg)
        Assert.Equal(3.45D, srReading.TareKg)
        Assert.Equal(120D, srReading.NetWeightKg)
        Assert.True(srReading.Stable)
        Assert.False(srReading.Zero)
        Assert.Equal(0.05D, srReading.AccuracyKg)
    End Sub

    <Fact>
    Public Sub ReplyWithBadCrcIsRefused()
        m_device.Reply = AddressOf ScaleRegisters
        m_device.CorruptCrc = True

        Dim exModbus = Assert.Throws(Of ModbusException)(Sub() m_scale.TakeReading())
        Assert.Contains("CRC", exModbus.Message)
    End Sub

    <Fact>
    Public Sub NoReplyTimesOut()
        m_device.Reply = Function(abytRequest) Nothing

        Assert.Throws(Of TimeoutException)(Sub() m_scale.TakeReading())
    End Sub

    <Fact>
    Public Sub TareIsRetriedWhileTheCellIsBusy()
        ' The cell answers "equipment failure" (exception 4) until the third tare command.
        m_device.Reply = Function(abytRequest)
                             If m_device.Requests.Count < 3 Then Return New Byte() {1, &H85, 4}
                             Return abytRequest
                         End Function

        Assert.True(m_scale.PerformTare(5000))
        Assert.Equal(3, m_device.Requests.Count)
        Assert.All(m_device.Requests, Sub(abytRequest) Assert.Equal(New Byte() {1, 5, 0, 8, &HFF, 0}, abytRequest))
    End Sub

    <Fact>
    Public Sub OtherExceptionRepliesReachTheCaller()
        m_device.Reply = Function(abytRequest) New Byte() {1, &H85, 2}

        Dim exModbus = Assert.Throws(Of ModbusException)(Sub() m_scale.PerformZero())
        Assert.Equal(ModbusError.IllegalDataAddress, exModbus.ErrorType)
        Assert.Equal(New Byte() {1, 5, 0, 9, &HFF, 0}, m_device.Requests.Single())
    End Sub

    <Fact>
    Public Sub DigitalInputIsReadFromItsBit()
        m_device.Reply = Function(abytRequest) New Byte() {1, 2, 1, 1}

        Assert.True(m_scale.ReadDigitalInput())
        Assert.Equal(New Byte() {1, 2, 0, 7, 0, 1}, m_device.Requests.Single())
    End Sub

End Class
